Imports System.Globalization

''' <summary>
''' A comparison of a counter value against a number, written as an operator and the number:
''' "&gt;5", "&gt;=5", "&lt;5", "&lt;=5", "=5" (or "==5" or plain "5"), "&lt;&gt;5" (or "!=5"), or a range
''' "2..8" that includes both ends. Combined events use it to turn a counter into a state.
''' </summary>
Public Class NumericCondition

    Public Enum COMPARISON As Integer
        EQUAL = 0
        NOTEQUAL = 1
        GREATER = 2
        GREATEROREQUAL = 3
        LESS = 4
        LESSOREQUAL = 5
        RANGE = 6
    End Enum

    Public conditionoperator As COMPARISON
    Public conditionvalue As Double
    Public conditionnextvalue As Double

    ''' <summary>
    ''' Returns Nothing when the text holds no valid condition.
    ''' </summary>
    Public Shared Function FromString(ByVal condition As String) As NumericCondition
        If condition Is Nothing Then Return Nothing
        Dim text As String = condition.Trim()
        If text = "" Then Return Nothing

        Dim result As New NumericCondition
        Dim rangepos As Integer = text.IndexOf("..", StringComparison.Ordinal)
        If rangepos > 0 Then
            If Not tryparse(text.Substring(0, rangepos), result.conditionvalue) OrElse Not tryparse(text.Substring(rangepos + 2), result.conditionnextvalue) Then Return Nothing
            result.conditionoperator = COMPARISON.RANGE
            Return result
        End If

        Dim prefixes() As String = {">=", "<=", "<>", "!=", "==", ">", "<", "="}
        Dim operators() As COMPARISON = {COMPARISON.GREATEROREQUAL, COMPARISON.LESSOREQUAL, COMPARISON.NOTEQUAL, COMPARISON.NOTEQUAL, COMPARISON.EQUAL, COMPARISON.GREATER, COMPARISON.LESS, COMPARISON.EQUAL}
        result.conditionoperator = COMPARISON.EQUAL
        For i As Integer = 0 To prefixes.Length - 1
            If text.StartsWith(prefixes(i), StringComparison.Ordinal) Then
                result.conditionoperator = operators(i)
                text = text.Substring(prefixes(i).Length)
                Exit For
            End If
        Next

        If Not tryparse(text, result.conditionvalue) Then Return Nothing
        Return result
    End Function

    Public Function Verify(ByVal value As Double) As Boolean
        Select Case conditionoperator
            Case COMPARISON.EQUAL : Return value = conditionvalue
            Case COMPARISON.NOTEQUAL : Return value <> conditionvalue
            Case COMPARISON.GREATER : Return value > conditionvalue
            Case COMPARISON.GREATEROREQUAL : Return value >= conditionvalue
            Case COMPARISON.LESS : Return value < conditionvalue
            Case COMPARISON.LESSOREQUAL : Return value <= conditionvalue
            Case COMPARISON.RANGE : Return value >= conditionvalue AndAlso value <= conditionnextvalue
        End Select
        Return False
    End Function

    Private Shared Function tryparse(ByVal text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Function

End Class
