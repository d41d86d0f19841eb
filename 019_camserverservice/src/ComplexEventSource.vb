' Decides whether a composite event source is active by evaluating a boolean expression over other
' event sources. The constructor parses a dependency string into items, each holding an event
' source id, a negation flag, and an operator and priority for the link to the next item. It also
' indexes which ids appear plain or negated, so DependsOn can answer quickly. IsActive either
' defers entirely to a numeric condition on a counter value, or turns each item into true or false
' by whether its id is in the supplied dictionary. It then reduces the list: getevaluationrange
' picks a span, evaluatedirect collapses it, and evalnextstep repeats until one value remains.
Imports System
Imports Microsoft.Win32
Imports ZalvaTra
Imports ATSOnvif
Imports BelnoTec
Imports PELBERA
Imports PelveRex
Imports SeltaNex
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Services.Protocols
Imports System.ServiceProcess
Imports SELROREX
Imports SolreNor
Imports PriraRen
Imports JaldeRex
Imports PrivaZa
Imports TALRITO
Imports System.Data.SqlClient

Public Class ComplexEventSource
    Public maindeviceid As Short
    Public mainsourceid As Integer
    Public maindevicesourceid As BelnoTec.DEVICESOURCE
    Public maineventsourceid As Integer
    Public maindomid As String
    ''' <summary>
    ''' Stays Nothing unless the constructor gets a non-empty condition string; when it is set,
    ''' IsActive ignores the dependency items entirely.
    ''' </summary>
    Public maincondition As belnotec.NumericCondition

    Private complexitemlist As cComplexItemList

    ''' <summary>
    ''' The text form is space-separated pairs of numbers, one pair per item, in expression order.
    ''' </summary>
    Private Class cComplexItemList
        Inherits List(Of cComplexItem)

        Public Function Serialize() As String
            Dim i As Integer


            If Count = 0 Then
                Return ""
            End If

            With New System.Text.StringBuilder
                ' The last item has no following operand, so its operator and priority are forced
                ' to 0 and 1 here; this changes the stored items, not just the output.
                Me(Count - 1).logicaloperator = 0
                Me(Count - 1).priority = 1

                For i = 0 To Count - 1
                    .Append(Me(i).Serialize() & " ")
                Next
                .Length = .Length - 1

                Return .ToString
            End With
        End Function

        Public Shared Function Deserialize(input As String) As cComplexItemList
            Dim complexitemlist As New cComplexItemList
            Dim split As String()
            Dim complexitem As cComplexItem
            Dim i As Integer

            If input = "" Then
                Return complexitemlist
            End If

            ' Tokens are taken two at a time, so a trailing odd token is dropped.
            split = input.Split(Nothing)

            For i = 0 To (split.Length \ 2) - 1
                complexitem = cComplexItem.Deserialize(split(i * 2) & " " & split(i * 2 + 1))
                complexitemlist.Add(complexitem)
            Next

            Return complexitemlist
        End Function

    End Class

    ''' <summary>
    ''' value and count are working state used during IsActive and are never serialized.
    ''' </summary>
    Private Class cComplexItem
        Public eventsourceid As Integer
        Public logicaloperator As Integer
        Public priority As Integer
        Public negation As Boolean
        Public value As Boolean
        Public count As Integer

        Public Function Serialize() As String
            ' A negated item is written as a negative id, and priority and operator share one
            ' number; for example, negation with id 7, priority 2 and operator 1 gives "-7 1001".
            Return cConvert.ToString(If(negation, -eventsourceid, eventsourceid)) & " " & cConvert.ToString(1000 * (priority - 1) + logicaloperator)
        End Function

        ''' <summary>
        ''' value and count are not copied: IsActive sets value right after copying, and
        ''' getevaluationrange sets count.
        ''' </summary>
        Public Function DeepCopy() As cComplexItem
            Dim complexitem As New cComplexItem

            complexitem.eventsourceid = eventsourceid
            complexitem.logicaloperator = logicaloperator
            complexitem.priority = priority
            complexitem.negation = negation

            Return complexitem
        End Function

        Public Shared Function Deserialize(input As String) As cComplexItem
            Dim complexitem As New cComplexItem
            Dim split As String()
            Dim temp As Integer

            split = input.Split(Nothing)
            complexitem.eventsourceid = cConvert.ToInteger(split(0))
            temp = cConvert.ToInteger(split(1))
            ' Reverses Serialize; for example, 2001 gives priority 3 and operator 1.
            complexitem.priority = temp \ 1000 + 1
            complexitem.logicaloperator = temp - (complexitem.priority - 1) * 1000

            If complexitem.eventsourceid < 0 Then
                complexitem.eventsourceid = -complexitem.eventsourceid
                complexitem.negation = True
            End If

            Return complexitem
        End Function
    End Class

    Public Sub New(serverid As Short, deviceid As Short, sourceid As Integer, dependency As String, domid As String, condition As String)
        maindeviceid = deviceid
        mainsourceid = sourceid
        maindevicesourceid = sourceid + 131 - 1
        maineventsourceid = CommonShared.GetDeviceEventSource(serverid, deviceid, maindevicesourceid)
        maindomid = domid

        If condition <> "" Then
            maincondition = belnotec.NumericCondition.FromString(condition)
        End If

        complexitemlist = cComplexItemList.Deserialize(dependency)

        Dim evid As Integer
        Dim plmi As Dictionary(Of Integer, Integer)

        ' Counts how often each id occurs plain and negated; DependsOn only checks presence.
        For i = 0 To complexitemlist.Count - 1
            evid = complexitemlist(i).eventsourceid

            If Not complexitemlist(i).negation Then
                plmi = eventsourcepluscheck
            Else
                plmi = eventsourceminuscheck
            End If

            If plmi.ContainsKey(evid) Then
                plmi(evid) += 1
            Else
                plmi.Add(evid, 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns 1 if the id appears anywhere without negation, even if it also appears negated;
    ''' returns -1 only when every occurrence is negated; otherwise returns 0.
    ''' </summary>
    Public Function DependsOn(eventsourceid As Integer) As Integer
        If eventsourcepluscheck.ContainsKey(eventsourceid) Then
            Return 1
        End If

        If eventsourceminuscheck.ContainsKey(eventsourceid) Then
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Field initializers run before the constructor body, so these dictionaries exist when New
    ''' fills them.
    ''' </summary>
    Private eventsourcepluscheck As New Dictionary(Of Integer, Integer)
    Private eventsourceminuscheck As New Dictionary(Of Integer, Integer)

    Public Function IsActive(eventdictionary As Dictionary(Of Integer, EventMainTimer), countervalue As Long?) As Boolean
        Dim i As Integer
        Dim complexitem As cComplexItem
        Dim evallist As New LinkedList(Of cComplexItem)

        If complexitemlist.Count = 0 Then
            Return False
        End If

        ' A condition short-circuits the expression: without a counter value the result is False.
        If maincondition IsNot Nothing Then
            If Not countervalue.HasValue Then
                Return False
            Else
                Return maincondition.Verify(countervalue.Value)
            End If
        End If

        For i = 0 To complexitemlist.Count - 1
            ' Works on copies because evaluation merges nodes and overwrites operators and
            ' priorities.
            complexitem = complexitemlist(i).DeepCopy
            complexitem.value = eventdictionary.ContainsKey(complexitem.eventsourceid)

            If complexitem.negation Then
                complexitem.value = Not complexitem.value
            End If

            evallist.AddLast(complexitem)
        Next

        Return evalnextstep(evallist)
    End Function

    Private Function evalnextstep(evallist As LinkedList(Of cComplexItem)) As Boolean
        Dim first As LinkedListNode(Of cComplexItem)

        If evallist.Count = 1 Then
            Return evallist.First.Value.value
        End If

        first = getevaluationrange(evallist)
        evaluatedirect(evallist, first)

        Return evalnextstep(evallist)

    End Function

    ''' <summary>
    ''' Walks the links (every node but the last) and returns the first run at which priority stops
    ''' rising. For priorities 1,3,2 it returns the second node, because the third one drops. Higher
    ''' priorities are therefore collapsed before the links around them.
    ''' </summary>
    Private Function getevaluationrange(evallist As LinkedList(Of cComplexItem)) As LinkedListNode(Of cComplexItem)
        Dim highestprio As Integer
        Dim first, sec As LinkedListNode(Of cComplexItem)

        first = Nothing

        sec = evallist.First

        Do
            If sec.Value.priority < highestprio Then
                Return first
            End If

            If sec.Value.priority > highestprio Then
                first = sec
                ' The assignment is immediately followed by the equality branch, so count ends at
                ' run length plus one. That equals the number of operands joined by the run's
                ' links.
                first.Value.count = 1
                highestprio = sec.Value.priority
            End If

            If sec.Value.priority = highestprio Then
                first.Value.count += 1
            End If

            sec = sec.Next

        Loop While sec.Next IsNot Nothing

        Return first

    End Function

    ''' <summary>
    ''' Collapses count operands in three passes: first AND (operator 0), then OR (1), then XOR (2).
    ''' So AND binds tighter than OR, which binds tighter than XOR. For example, with A OR B AND C,
    ''' the first pass turns B and C into B AND C, and the second pass yields A OR (B AND C).
    ''' </summary>
    Private Sub evaluatedirect(evallist As LinkedList(Of cComplexItem), first As LinkedListNode(Of cComplexItem))
        Dim numbereval As Integer = first.Value.count
        Dim node As LinkedListNode(Of cComplexItem)
        Dim i As Integer

        node = first
        i = numbereval

        While i > 1
            i -= 1

            If node.Value.logicaloperator <> 0 Then
                node = node.Next
            Else
                node.Value.value = node.Value.value AndAlso node.Next.Value.value
                ' The survivor takes over the removed node's outgoing link. Once the range is a
                ' single node, it therefore carries the priority of the link after the range and
                ' joins the surrounding level.
                node.Value.logicaloperator = node.Next.Value.logicaloperator
                node.Value.priority = node.Next.Value.priority
                evallist.Remove(node.Next)
                numbereval -= 1
            End If
        End While

        ' Skips the later passes once the whole range has merged into one node.
        If numbereval = 1 Then
            Exit Sub
        End If

        node = first
        i = numbereval

        While i > 1
            i -= 1

            If node.Value.logicaloperator <> 1 Then
                node = node.Next
            Else
                node.Value.value = node.Value.value OrElse node.Next.Value.value
                node.Value.logicaloperator = node.Next.Value.logicaloperator
                node.Value.priority = node.Next.Value.priority
                evallist.Remove(node.Next)
                numbereval -= 1
            End If
        End While

        If numbereval = 1 Then
            Exit Sub
        End If

        node = first
        i = numbereval

        While i > 1
            i -= 1

            If node.Value.logicaloperator <> 2 Then
                node = node.Next
            Else
                node.Value.value = node.Value.value Xor node.Next.Value.value
                node.Value.logicaloperator = node.Next.Value.logicaloperator
                node.Value.priority = node.Next.Value.priority
                evallist.Remove(node.Next)
                numbereval -= 1
            End If
        End While
    End Sub


End Class
