' Stand-in for the utility library PWUtil5: a keyed, 1-based collection.

''' <summary>
''' Items with string keys in insertion order. Item takes a key or a 1-based index and gives
''' Nothing (or the given default) when there is no such item.
''' </summary>
Public Class clsCollection
    Private m_Keys As New List(Of String)
    Private m_Items As New List(Of Object)

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>Adds the item before or after the item with the given key; False when the key is there already.</summary>
    Public Function Add(ByVal item As Object, ByVal key As String, Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing) As Boolean
        If m_Keys.Contains(key) Then Return False
        Dim pos As Integer = m_Items.Count
        If before IsNot Nothing AndAlso IndexOf(before) >= 0 Then
            pos = IndexOf(before)
        ElseIf after IsNot Nothing AndAlso IndexOf(after) >= 0 Then
            pos = IndexOf(after) + 1
        End If
        m_Keys.Insert(pos, key)
        m_Items.Insert(pos, item)
        Return True
    End Function

    ''' <summary>Removes the item with this key or 1-based index; tells whether it removed one.</summary>
    Public Function Remove(ByVal index As Object) As Boolean
        Dim pos As Integer = IndexOf(index)
        If pos < 0 Then Return False
        m_Keys.RemoveAt(pos)
        m_Items.RemoveAt(pos)
        Return True
    End Function

    Public ReadOnly Property Item(ByVal index As Object) As Object
        Get
            Return Item(index, Nothing)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal index As Object, ByVal defaultvalue As Object) As Object
        Get
            Dim pos As Integer = IndexOf(index)
            If pos < 0 Then Return defaultvalue
            Return m_Items(pos)
        End Get
    End Property

    Private Function IndexOf(ByVal index As Object) As Integer
        If TypeOf index Is String Then Return m_Keys.IndexOf(CStr(index))
        Dim pos As Integer = CInt(index) - 1
        If pos >= 0 AndAlso pos < m_Items.Count Then Return pos
        Return -1
    End Function
End Class
