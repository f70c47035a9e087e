' Stand-in for ComponentArt.Web.UI.Calendar, the commercial calendar control that the pages and
' UCActMain1 place beside their date boxes (a pop-up date picker). It replaces that control only so
' far as this program uses it: a plain server control that the markup can place
' (<ca:Calendar id="UCDate" runat="server" />), that renders as an empty <span> and keeps
' PopUpExpandControlId (the date box it belongs to) in view state across postbacks.
' The dates themselves are typed into the pages' text boxes.

Namespace ComponentArt.Web.UI

    Public Class Calendar
        Inherits WebControl

        ''' <summary>The client name of the date box that the pop-up belongs to.</summary>
        Public Property PopUpExpandControlId As String
            Get
                Return CStr(ViewState("PopUpExpandControlId"))
            End Get
            Set(ByVal value As String)
                ViewState("PopUpExpandControlId") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If PopUpExpandControlId <> "" Then writer.AddAttribute("data-for", PopUpExpandControlId)
        End Sub

    End Class

End Namespace
