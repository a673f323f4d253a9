Namespace Brarevia.NetListView

    Partial Class NetListView
        Inherits ListView

        ''' <summary>Clean up any resources being used</summary>
        <DebuggerNonUserCode()> _
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing Then
                    If Not (components Is Nothing) Then
                        components.Dispose()
                    End If
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        ''' <summary>The container for this control</summary>
        Private components As System.ComponentModel.IContainer

        ''' <summary>Required by the Windows Form Designer</summary>
        <DebuggerStepThrough()> _
        Private Overloads Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
        End Sub

    End Class

End Namespace
