Imports ToolsFun
Imports Xunit

''' <summary>Rules of the helpers that need no database.</summary>
Public Class LibTests

    ''' <summary>
    ''' ROC years add 1911 (115 becomes 2026), with or without slashes; surrounding spaces are
    ''' ignored; 2026 is not a leap year, so 115/02/29 gives Nothing, as do year 0, a missing day
    ''' and an empty string.
    ''' </summary>
    <Theory>
    <InlineData("115/01/05", "2026/01/05")>
    <InlineData("1150105", "2026/01/05")>
    <InlineData("2026/01/05", "2026/01/05")>
    <InlineData(" 20260105 ", "2026/01/05")>
    <InlineData("115/02/29", Nothing)>
    <InlineData("0/01/05", Nothing)>
    <InlineData("115/01", Nothing)>
    <InlineData("", Nothing)>
    Public Sub StrToDate_ReadsRocAndGregorian_EmptyOrMalformedGiveNothing(ByVal parText As String, ByVal parExpected As String)
        Assert.Equal(parExpected, WebDateFun.StrToDate(parText, 0))
    End Sub

    <Fact>
    Public Sub SetItems_Refill_KeepsSelectedValueAndShowsCode()
        Dim objDT As New DataTable
        objDT.Columns.Add("Code") : objDT.Columns.Add("Name")
        objDT.Rows.Add("A0001", "王小明") : objDT.Rows.Add("A0002", "李小華")
        ' as after showing a record: one item holding the stored value
        Dim objDDL As New DropDownList
        objDDL.Items.Add(New ListItem("A0002 李小華", "A0002"))
        ' With the fifth argument True, the stored value A0002 stays selected after the refill,
        ' and each item shows its code and name.
        WebDDListFun.SetItems(objDDL, objDT, , , True, False)
        Assert.Equal(2, objDDL.Items.Count)
        Assert.Equal("A0002", objDDL.SelectedValue)
        Assert.Equal("A0001 王小明", objDDL.Items(0).Text)
        ' a stored value the new list lacks: dropped, or kept when asked
        objDDL.Items.Clear() : objDDL.Items.Add(New ListItem("舊單位", "D99"))
        ' The "......" text adds a leading empty-valued item; D99 is not in the table, so it is
        ' dropped.
        WebDDListFun.SetItems(objDDL, objDT, "......")
        Assert.Equal(New String() {"", "A0001", "A0002"}, objDDL.Items.Cast(Of ListItem).Select(Function(i) i.Value).ToArray())
        objDDL.Items.Clear() : objDDL.Items.Add(New ListItem("舊單位", "D99"))
        ' With the sixth argument True, D99 is kept as a third item and stays selected.
        WebDDListFun.SetItems(objDDL, objDT, , , False, True)
        Assert.Equal("D99", objDDL.SelectedValue)
        Assert.Equal(3, objDDL.Items.Count)
    End Sub

End Class
