Imports System.Reflection

Public Class LicenseTests

    <Fact>
    Public Sub ShownFormTellsTheCopyIsNotLicensed()
        Dim sMessage As String = Nothing
        ' The timer finds the message box while it runs modally, reads its private text and closes
        ' it so that OnShown can return.
        Using oForm As New Form, oList As New NetListView, _
              oTimer As Timer = ListFixture.WhenOpen("MessageBoxForm", _
                  Sub(oBox As Form)
                      sMessage = CStr(oBox.GetType().GetField("msgbox_text", _
                          BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oBox))
                      oBox.Close()
                  End Sub)
            ' Unlike in ListFixture, the list joins the form before Shown is raised.
            oForm.Controls.Add(oList)
            ' Raises the form's Shown event, as showing it would, without showing it.
            GetType(Form).GetMethod("OnShown", BindingFlags.Instance Or BindingFlags.NonPublic) _
                .Invoke(oForm, {EventArgs.Empty})
        End Using
        Assert.Contains("not licensed", sMessage)
    End Sub

End Class
