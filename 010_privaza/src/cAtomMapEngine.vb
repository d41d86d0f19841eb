Imports System.Threading

Public Class cAtomMapEngine

    ''' <summary>
    ''' When this many mappings exist, the oldest REMOVEELEMENTS are evicted before adding, e.g. at
    ''' 40000 entries one insert leaves 39001.
    ''' </summary>
    Private Const MAXELEMENTS As Integer = 40000
    Private Const REMOVEELEMENTS As Integer = 1000

    Private mapdictionary As New Dictionary(Of Long, Integer)
    Private mapqueue As New Queue(Of Long)
    ''' <summary>
    ''' None of the other members take this lock, so callers must wrap each use in Lock/Unlock.
    ''' </summary>
    Private lockhandle As New AutoResetEvent(True)

    Public Sub Lock()
        lockhandle.WaitOne()
    End Sub

    Public Sub Unlock()
        lockhandle.Set()
    End Sub

    ''' <summary>
    ''' Dictionary and queue are cleared together so the queue never names keys the eviction would
    ''' miss.
    ''' </summary>
    Public Sub Clear()
        mapdictionary.Clear()
        mapqueue.Clear()
    End Sub

    Public Sub MapAtom(ByVal atomid As Integer, ByVal deviceid As Short, ByVal index As Integer)

        Dim atomkey As Long
        Dim atomindex As Integer

        atomkey = (CLng(deviceid) << 32) Or atomid

        'se esiste, si modifica la mappatura con l'indice piu' piccolo
        If mapdictionary.TryGetValue(atomkey, atomindex) Then
            ' -1 marks an unmapped atom, so any index replaces it; otherwise only a smaller index
            ' wins.
            If atomindex < 0 OrElse index < atomindex Then
                mapdictionary(atomkey) = index
            End If
            Exit Sub
        End If

        'se il numero di mapping raggiunge il massimo, si effettua pulizia
        'della coda elimando alcuni elementi
        If mapdictionary.Count >= MAXELEMENTS Then
            Dim i As Integer
            For i = 0 To REMOVEELEMENTS - 1
                Dim oldatomkey As Long
                oldatomkey = mapqueue.Dequeue()
                mapdictionary.Remove(oldatomkey)
            Next
        End If

        'si effettua un nuovo mapping
        mapdictionary.Add(atomkey, index)
        ' Updates to an existing key do not move it in the queue, so eviction order stays by first
        ' mapping.
        mapqueue.Enqueue(atomkey)

    End Sub

    ''' <summary>
    ''' Unlike MapAtom this never adds a key; unknown atoms are ignored.
    ''' </summary>
    Public Sub RemapAtom(ByVal atomid As Integer, ByVal deviceid As Short, ByVal index As Integer)

        Dim atomkey As Long
        Dim atomindex As Integer

        atomkey = (CLng(deviceid) << 32) Or atomid

        'se esiste, si modifica la mappatura con l'indice piu' piccolo
        If mapdictionary.TryGetValue(atomkey, atomindex) Then
            If atomindex < 0 OrElse index < atomindex Then
                mapdictionary(atomkey) = index
            End If
        End If

    End Sub

    Public Sub UnmapAtom(ByVal atomid As Integer, ByVal deviceid As Short, ByVal index As Integer)

        Dim atomkey As Long
        Dim atomindex As Integer

        atomkey = (CLng(deviceid) << 32) Or atomid

        'se presente e se l'indice di rimozione e' <= dell'indice dell'atomo mappato, si toglie il mapping
        If mapdictionary.TryGetValue(atomkey, atomindex) Then
            If index <= atomindex Then
                ' The key stays in the dictionary with -1 and still counts toward MAXELEMENTS.
                mapdictionary(atomkey) = -1
            End If
        End If

    End Sub

    Public Sub UnmapAtoms(ByVal index As Integer)

        ' Keys are collected first because changing dictionary values inside For Each throws
        ' InvalidOperationException.
        Dim modifylist As New List(Of Long)
        Dim item As KeyValuePair(Of Long, Integer)

        'si cercano tutti gli atomi (non appartenenti ad uno stesso device)
        'da modificare il cui index deve essere maggiore. Questo e' O(N)
        For Each item In mapdictionary
            If index <= item.Value Then
                modifylist.Add(item.Key)
            End If
        Next

        'si modificano gli atomi trovati
        For i As Integer = 0 To modifylist.Count - 1
            mapdictionary(modifylist(i)) = -1
        Next

    End Sub

    Public Function GetAtom(ByVal atomid As Integer, ByVal deviceid As Short) As Integer

        Dim atomkey As Long
        Dim atomindex As Integer

        atomkey = (CLng(deviceid) << 32) Or atomid

        ' Absent and unmapped atoms both come back as -1.
        If Not mapdictionary.TryGetValue(atomkey, atomindex) Then
            atomindex = -1
        End If

        Return atomindex

    End Function

End Class
