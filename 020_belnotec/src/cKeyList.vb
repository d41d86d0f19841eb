''' <summary>
''' Keeps key/value pairs in a dictionary for lookup by key, plus a parallel list of keys in
''' insertion order so values can also be reached by position. Add, Remove and Clear update both
''' collections together, keeping them the same length.
''' </summary>
Public Class cKeyList(Of keytype, valuetype)
    Private internaldictionary As Dictionary(Of keytype, valuetype)
    Private internallist As List(Of keytype)
    Public Sub New()
        internaldictionary = New Dictionary(Of keytype, valuetype)
        internallist = New List(Of keytype)
    End Sub
    Public Function ContainsKey(key As keytype) As Boolean
        ContainsKey = internaldictionary.ContainsKey(key)
    End Function
    Public Function Count() As Integer
        Count = internaldictionary.Count()
    End Function
    Public Sub Clear()
        internaldictionary.Clear()
        internallist.Clear()
    End Sub
    Public Sub Add(key As keytype, value As valuetype)
        ' Dictionary Add throws on a duplicate key before the list is touched, so the two
        ' collections stay aligned.
        internaldictionary.Add(key, value)
        internallist.Add(key)
    End Sub
    Public Sub Remove(key As keytype)
        internaldictionary.Remove(key)
        internallist.Remove(key)
    End Sub
    Public Function Item(key As keytype) As valuetype
        Item = internaldictionary(key)
    End Function
    Public Function Item(index As Integer) As valuetype
        Item = internaldictionary(internallist(index))
    End Function
    Public Function ItemKey(index As Integer) As keytype
        ItemKey = internallist(index)
    End Function
End Class
