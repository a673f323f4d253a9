''' <summary>Shows a form with a NetListView in Details view.</summary>
Module Program

    Sub Main()
        Dim oForm As New Form With {.Text = "NetListView example", .ClientSize = New Size(420, 200)}
        Dim oList As New NetListView With {.Dock = DockStyle.Fill, .View = View.Details}
        oList.Columns.Add("Name", 160)
        oList.Columns.Add("Number", 100)
        oList.Columns.Add("Date", 120)
        oList.EditMode = EditModeEnum.TextBox
        oForm.Controls.Add(oList)
        ' Each Row lists one item's cells in column order, the item's own text first; numbers and
        ' dates are passed as plain text.
        oList.AddRange(New NewRow() {Row("Anna", "12", "2024-03-01"), Row("Bruno", "3", "2023-11-20"), _
                                     Row("Carla", "27", "2024-01-15"), Row("Dario", "8", "2022-07-09"), _
                                     Row("Elena", "15", "2023-05-30")})
        Application.Run(oForm)
    End Sub

    ''' <summary>
    ''' Each call copies its arguments into a new List, so no two rows share one Values list.
    ''' </summary>
    Private Function Row(ByVal ParamArray sValues() As String) As NewRow
        Return New NewRow With {.Values = New List(Of String)(sValues)}
    End Function

End Module
