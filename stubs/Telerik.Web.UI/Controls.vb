' Stand-in for the Telerik.Web.UI control suite, which no package registry serves. It holds only the
' members this project calls, written from those callers: combo boxes keep their items in order and
' sort them by text; menu and panel items keep their links and children. Nothing is rendered.

Public Enum RadComboBoxSort
    None = 0
    Ascending = 1
    Descending = 2
End Enum

Public Class RadComboBoxItem
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property Selected As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String, ByVal value As String)
        Me.Text = text
        Me.Value = value
    End Sub
End Class

Public Class RadComboBox
    Public ReadOnly Property Items As New List(Of RadComboBoxItem)
    Public Property Sort As RadComboBoxSort

    ''' <summary>Orders the items by their text as Sort says; a stable sort, so equal texts keep their order.</summary>
    Public Sub SortItems()
        If Sort = RadComboBoxSort.None Then Return
        Dim sorted = Items.OrderBy(Function(i) i.Text, StringComparer.CurrentCultureIgnoreCase).ToList()
        If Sort = RadComboBoxSort.Descending Then sorted.Reverse()
        Items.Clear()
        Items.AddRange(sorted)
    End Sub
End Class

Public Class RadMenuItem
    Public Property Text As String = ""
    Public Property NavigateUrl As String = ""
    Public Property Target As String = ""
    Public Property CssClass As String = ""
    Public Property FocusedCssClass As String = ""
    Public Property ClickedCssClass As String = ""
    Public ReadOnly Property Items As New List(Of RadMenuItem)
End Class

Public Class RadPanelItem
    Public Property Text As String = ""
    Public Property NavigateUrl As String = ""
    Public Property Target As String = ""
    Public ReadOnly Property Items As New List(Of RadPanelItem)
End Class
