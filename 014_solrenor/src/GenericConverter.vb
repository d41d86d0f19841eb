' Picks, once per type argument, the Converter parse method whose return type matches t1 and
' exposes it as a typed delegate, so generic code can call GenericConverter(Of
' Integer).Convert(text, ok) without branching on type. The lookup runs in the shared field
' initializer on first use of each closed generic type, and later calls go straight to the bound
' Shared method.
Imports System.Reflection
Public Class GenericConverter(Of t1)

    ''' <summary>
    ''' The ByRef Boolean mirrors the parse methods' flag, and binding needs the return type to be
    ''' exactly t1.
    ''' </summary>
    Public Delegate Function ConvertFunction(ByVal value As String,
                                             ByRef result As Boolean) As t1

    Public Shared ReadOnly Convert As ConvertFunction = preparefunction()


    Private Shared Function preparefunction() As ConvertFunction
        Dim m As MethodInfo
        Dim t As Type = GetType(Converter)
        Dim t1Type As Type = GetType(t1)

        If t1Type Is GetType(Int16) Then
            ' MakeByRefType is needed for GetMethod to match the ByRef flag parameter; without it
            ' the lookup finds no overload.
            m = t.GetMethod("ToShort", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(UInt16) Then
            m = t.GetMethod("ToUShort", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(Int32) Then
            m = t.GetMethod("ToInteger", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(UInt32) Then
            m = t.GetMethod("ToUInteger", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(Int64) Then
            m = t.GetMethod("ToLong", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(UInt64) Then
            m = t.GetMethod("ToULong", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(Double) Then
            m = t.GetMethod("ToDouble", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(Single) Then
            m = t.GetMethod("ToSingle", {GetType(String), GetType(Boolean).MakeByRefType})

        ElseIf t1Type Is GetType(Decimal) Then
            m = t.GetMethod("ToDec", {GetType(String), GetType(Boolean).MakeByRefType})
        ElseIf t1Type Is GetType(Date) Then
            m = t.GetMethod("ToDate", {GetType(String), GetType(Boolean).MakeByRefType})
        ElseIf t1Type Is GetType(Boolean) Then
            m = t.GetMethod("ToBool", {GetType(String), GetType(Boolean).MakeByRefType})
        ElseIf t1Type Is GetType(String) Then
            m = t.GetMethod("ToString", {GetType(String), GetType(Boolean).MakeByRefType})
        Else
            m = Nothing
        End If


        ' For a type with no branch, m stays Nothing and CreateDelegate throws, which surfaces as
        ' a TypeInitializationException the first time Convert is touched for that t1.
        Return [Delegate].CreateDelegate(GetType(GenericConverter(Of t1).ConvertFunction), m)


    End Function
End Class
