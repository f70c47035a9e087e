Namespace MyExtensionsTools
    Public Class ExtenBoolean
        ''' <summary>A flag column's text as a Boolean: "1", "Y" and "True" (any case) are True, anything else False.</summary>
        Public Shared Function ToMyBoolean(ByVal parVal As String) As Boolean
            Select Case Trim(parVal & "").ToUpperInvariant()
                Case "1", "Y", "TRUE"
                    Return True
                Case Else
                    Return False
            End Select
        End Function
    End Class
End Namespace
