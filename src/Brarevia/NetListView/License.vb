Namespace Brarevia.NetListView

    ''' <summary>
    ''' Licence check of the control. There is no licence key and no licence store, so the check
    ''' never passes: it tells the user that this copy is not licensed.
    ''' </summary>
    Friend NotInheritable Class License

        Private Sub New()
        End Sub

        ''' <summary>Tells the user, in a message box, that this copy is not licensed.</summary>
        Public Shared Sub Validate()
            MessageBox.Show("This copy of the control is not licensed.", "License", _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

    End Class

End Namespace
