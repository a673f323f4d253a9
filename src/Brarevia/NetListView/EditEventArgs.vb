Namespace Brarevia.NetListView

    ''' <summary>Informations about an item or subitem being edited.</summary>
    Public Class EditEventArgs
        Inherits EventArgs
        Implements IDisposable

        Private m_Item As ListViewItem
        Private m_SubItem As ListViewItem.ListViewSubItem
        Private m_SubItemIndex As Int32
        Private m_Text As String
        Private m_CancelEdit As Boolean = False

        Public Sub New(ByVal oItem As ListViewItem, ByVal oSubItem As ListViewItem.ListViewSubItem, _
                       ByVal iSubItemIndex As Int32, ByVal sText As String)
            m_Item = oItem
            m_SubItem = oSubItem
            m_SubItemIndex = iSubItemIndex
            m_Text = sText
        End Sub

        ''' <summary>Gets the item being edited.</summary>
        Public ReadOnly Property Item() As ListViewItem
            Get
                Return m_Item
            End Get
        End Property

        ''' <summary>Gets the subitem being edited.</summary>
        Public ReadOnly Property SubItem() As ListViewItem.ListViewSubItem
            Get
                Return m_SubItem
            End Get
        End Property

        ''' <summary>Gets the column index of the subitem being edited.</summary>
        Public ReadOnly Property SubItemIndex() As Int32
            Get
                Return m_SubItemIndex
            End Get
        End Property

        ''' <summary>Gets/Sets the edit text.</summary>
        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal Value As String)
                m_Text = Value
            End Set
        End Property

        ''' <summary>Gets/Sets if the edit is cancelled.</summary>
        Public Property CancelEdit() As Boolean
            Get
                Return m_CancelEdit
            End Get
            Set(ByVal Value As Boolean)
                m_CancelEdit = Value
            End Set
        End Property

        ''' <summary>Lets go of the item and subitem.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Item = Nothing
            m_SubItem = Nothing
        End Sub

    End Class

End Namespace
