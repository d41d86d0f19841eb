' Turns per-frame metadata records into and out of text and gives them typed fields. Each record
' is a run of tokens whose first character picks the record kind. MetaItem.FromString reads that
' character and hands the whole string to the matching subclass parser. Each subclass's ToString
' writes the same token order back. The two list classes split a longer string into records and
' join them again. The typed list keeps only the records of its type. MaskHelper converts a
' 150-byte mask to and from its 300-character hex form.
Imports solrenor

Public Class MetaItemList(Of type As MetaItem)

    Inherits List(Of type)

    ''' <summary>
    ''' Each piece goes through the generic MetaItem.FromString, which yields Nothing both for an
    ''' unknown prefix and for a record of another kind. Skipping Nothing therefore keeps only
    ''' records of type, and drops the rest without error.
    ''' </summary>
    Public Shared Shadows Function FromString(ByVal source As String) As MetaItemList(Of type)
        Dim result As New MetaItemList(Of type)
        For Each item As String In StringHelper.SafeSplit(StringSplitOptions.RemoveEmptyEntries, source)
            Dim i As type = MetaItem.FromString(Of type)(item)
            If Not i Is Nothing Then
                result.Add(i)
            End If
        Next
        Return result
    End Function

End Class

Public Class MetaItemList

    Inherits List(Of MetaItem)

    ''' <summary>
    ''' Nothing entries, which FromString below can add for unknown prefixes, are skipped here, so
    ''' they do not reach the output.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ll As New List(Of String)
        For i As Integer = 0 To Count - 1
            If Me(i) IsNot Nothing Then ll.Add(Me(i).ToString)
        Next
        Return StringHelper.SafeJoin(StringSplitOptions.RemoveEmptyEntries, ll.ToArray)
    End Function

    Public Shared Shadows Function FromString(ByVal source As String) As MetaItemList
        Dim result As New MetaItemList
        For Each item As String In StringHelper.SafeSplit(StringSplitOptions.RemoveEmptyEntries, source)
            ' Unlike the generic list, this adds the result even when it is Nothing, so the list
            ' can hold Nothing for each unrecognized record.
            result.Add(MetaItem.FromString(item))
        Next
        Return result
    End Function

End Class

Public MustInherit Class MetaItem

    ''' <summary>
    ''' Prefix letter set by each subclass constructor. ToString writes it as the first token, and
    ''' FromString dispatches on it.
    ''' </summary>
    Public type As Char
    ''' <summary>
    ''' Set to True only by the TextItem constructor, so it marks LicenseItem and WagonItem
    ''' instances.
    ''' </summary>
    Public istextitem As Boolean
    Public sample As MediaSample
    Public bitmapdata As Byte()
    Public bitmapoffset As Integer
    Public bitmapsize As Integer
    Public bitmapwidth As Integer
    Public bitmapheight As Integer
    Public detailtext As String
    Public bitmaptext As String

    Public Shared Function FromInputData(ByVal id As Integer, ByVal status As Integer) As InputItem
        Return New InputItem With {.inputid = id, .inputstatus = status}
    End Function

    Public Shared Function FromPingData(ByVal id As Integer, ByVal status As Integer, ByVal type As Integer) As PingItem
        Return New PingItem With {.pingid = id, .pingstatus = status, .pingtype = type}
    End Function

    ''' <summary>
    ''' textdirection is set to 0 and the car fields to "", so ToString on the result omits both
    ''' optional parts and writes exactly 12 tokens.
    ''' </summary>
    Public Shared Function FromLicenseData(ByVal id As Integer, ByVal text As String, ByVal totalchars As Integer, ByVal quality As Double, ByVal system As String, ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal readtime As Long) As LicenseItem
        Return New LicenseItem With {.textid = id, .textstring = text, .texttotalchars = totalchars, .textquality = quality, .textsystem = system, .textleft = left, .texttop = top, .textright = right, .textbottom = bottom, .textreadtime = readtime, .textdirection = Nothing, .carbrand = "", .carmodel = "", .carcolor = ""}
    End Function

    Public Shared Function FromWagonData(ByVal id As Integer, ByVal text As String, ByVal totalchars As Integer, ByVal quality As Double, ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal readtime As Long, ByVal valid As Boolean) As WagonItem
        Return New WagonItem With {.textid = id, .textstring = text, .texttotalchars = totalchars, .textquality = quality, .textleft = left, .texttop = top, .textright = right, .textbottom = bottom, .textreadtime = readtime, .textdirection = Nothing, .wagoniscrcvalid = valid}
    End Function

    Public Shared Function FromServerMotionData(ByVal level As Integer, ByVal threshold As Integer) As ServerMotionItem
        Return New ServerMotionItem With {.servermotionlevel = level, .servermotionthreshold = threshold}
    End Function

    Public Shared Function FromQualityData(ByVal status As Integer, ByVal level As Integer) As QualityItem
        Return New QualityItem With {.qualitystatus = status, .qualitylevel = level}
    End Function

    ''' <summary>
    ''' TryCast gives Nothing when the parsed record is not a type, so callers get Nothing both for
    ''' unknown prefixes and for kind mismatches.
    ''' </summary>
    Public Shared Function FromString(Of type As MetaItem)(ByVal source As String) As type
        Dim result As MetaItem = FromString(source)
        If result Is Nothing Then
            Return Nothing
        Else
            Return TryCast(result, type)
        End If
    End Function

    Public Shared Function FromString(ByVal source As String) As MetaItem
        ' Chars(0) raises IndexOutOfRangeException on an empty string, so callers must not pass
        ' "". Any letter not listed returns Nothing rather than throwing.
        Select Case source.Chars(0)
            Case "I"c : Return InputItem.FromString(source)
            Case "P"c : Return PingItem.FromString(source)
            Case "L"c : Return LicenseItem.FromString(source)
            Case "N"c : Return ServerMotionItem.FromString(source)
            Case "Q"c : Return QualityItem.FromString(source)
            Case "W"c : Return WagonItem.FromString(source)
            Case Else : Return Nothing
        End Select
    End Function

End Class

Public Class InputItem

    Inherits MetaItem

    Public inputid As Integer
    Public inputstatus As Integer

    Public Sub New()
        type = "I"c
    End Sub

    Public Overrides Function ToString() As String
        Return type & " " & Converter.ToString(inputid) & " " & Converter.ToString(inputstatus)
    End Function

    Public Overloads Shared Function FromString(ByVal source As String) As InputItem
        ' Tokens 1 and 2 are read by fixed index, so a record with fewer than three tokens raises
        ' IndexOutOfRangeException. Extra tokens are ignored.
        Dim tokens() As String = StringHelper.SafeSplit(StringSplitOptions.None, source)
        Dim item As New InputItem
        item.inputid = Converter.ToInteger(tokens(1), True)
        item.inputstatus = Converter.ToInteger(tokens(2), True)
        Return item
    End Function

End Class

Public Class PingItem

    Inherits MetaItem

    Public pingid As Integer
    Public pingstatus As Integer
    Public pingtype As Integer

    Public Sub New()
        type = "P"c
    End Sub

    Public Overrides Function ToString() As String
        Return type & " " & Converter.ToString(pingid) & " " & Converter.ToString(pingstatus) & " " & Converter.ToString(pingtype)
    End Function

    Public Overloads Shared Function FromString(ByVal source As String) As PingItem
        ' Needs at least four tokens: the prefix, id, status and type.
        Dim tokens() As String = StringHelper.SafeSplit(StringSplitOptions.None, source)
        Dim item As New PingItem
        item.pingid = Converter.ToInteger(tokens(1), True)
        item.pingstatus = Converter.ToInteger(tokens(2), True)
        item.pingtype = Converter.ToInteger(tokens(3), True)
        Return item
    End Function

End Class

Public MustInherit Class TextItem

    Inherits MetaItem

    Public textid As Integer
    Public textstring As String
    Public texttotalchars As Integer
    Public textquality As Double
    Public textsystem As String
    Public textleft As Integer
    Public texttop As Integer
    Public textright As Integer
    Public textbottom As Integer
    Public textreadtime As Long
    Public textdirection As Integer

    Public originalwidth As Integer
    Public originalheight As Integer

    Public Sub New()
        MyBase.New()
        istextitem = True
    End Sub

    ''' <summary>
    ''' Converts the left/top/right/bottom edges into a rectangle whose third and fourth arguments
    ''' are width and height. For example, left 100 and right 250 give 150.
    ''' </summary>
    Public Function GetAbsoluteRect() As IntRectangle
        Return New IntRectangle(Me.textleft, Me.texttop, Me.textright - Me.textleft, Me.textbottom - Me.texttop)
    End Function

    ''' <summary>
    ''' Scales the rectangle to parts per 100000 of the source frame. For example, textleft 320 in
    ''' an originalwidth of 1280 gives 320/1280*100000 = 25000. originalwidth and originalheight are
    ''' not set by the parsers and must be nonzero first. Otherwise the floating division yields
    ''' Infinity or NaN, and CInt raises OverflowException.
    ''' </summary>
    Public Function GetRelativeRect() As IntRectangle
        Return New IntRectangle(CInt(Me.textleft / Me.originalwidth * 100000), CInt(Me.texttop / Me.originalheight * 100000), CInt((Me.textright - Me.textleft) / Me.originalwidth * 100000), CInt((Me.textbottom - Me.texttop) / Me.originalheight * 100000))
    End Function

End Class

Public Class LicenseItem

    Inherits TextItem

    Public carbrand As String
    Public carmodel As String
    Public carcolor As String

    Public Sub New()
        MyBase.New()
        type = "L"c
    End Sub

    Public Overrides Function ToString() As String
        ' The literal "0" fills token 5, which FromString skips, so the fixed positions of system
        ' and the rectangle stay the same in both directions.
        Dim result As String = StringHelper.SafeJoin(StringSplitOptions.None, type, Converter.ToString(textid), textstring, Converter.ToString(texttotalchars), Converter.ToString(textquality), "0", textsystem, Converter.ToString(textleft), Converter.ToString(texttop), Converter.ToString(textright), Converter.ToString(textbottom), Converter.ToString(textreadtime))
        ' Direction is written only when positive and car data only when a brand is present. The
        ' output is therefore 12, 13, 15 or 16 tokens, and those counts are what FromString tells
        ' apart.
        If textdirection > 0 Then
            result &= " " & Converter.ToString(textdirection)
        End If
        If carbrand <> "" Then
            result &= " " & StringHelper.SafeJoin(StringSplitOptions.None, carbrand, carmodel, carcolor)
        End If
        Return result
    End Function

    Public Overloads Shared Function FromString(ByVal source As String) As LicenseItem
        Dim tokens() As String = StringHelper.SafeSplit(StringSplitOptions.None, source)
        Dim item As New LicenseItem
        item.textid = Converter.ToInteger(tokens(1), True)
        item.textstring = tokens(2)
        item.texttotalchars = Converter.ToInteger(tokens(3), True)
        item.textquality = Converter.ToDouble(tokens(4), True)
        ' Token 5 is not read. It is the placeholder that ToString writes as "0".
        item.textsystem = tokens(6)
        item.textleft = Converter.ToInteger(tokens(7), True)
        item.texttop = Converter.ToInteger(tokens(8), True)
        item.textright = Converter.ToInteger(tokens(9), True)
        item.textbottom = Converter.ToInteger(tokens(10), True)
        item.textreadtime = Converter.ToLong(tokens(11), True)
        With item
            ' Exactly 13 tokens means token 12 is the direction; 16 tokens mean direction at 12
            ' and car brand, model and color at 13 to 15; other lengths above 13 are read as
            ' car brand, model and color at 12 to 14, and no direction is read then.
            If tokens.Length = 13 Then
                .textdirection = Converter.ToInteger(tokens(12), True)
            ElseIf tokens.Length = 16 Then
                .textdirection = Converter.ToInteger(tokens(12), True)
                .carbrand = tokens(13)
                .carmodel = tokens(14)
                .carcolor = tokens(15)
            ElseIf tokens.Length > 12 Then
                .carbrand = tokens(12)
                .carmodel = tokens(13)
                .carcolor = tokens(14)
            End If
        End With
        Return item
    End Function

    ''' <summary>
    ''' Builds a readable label. For textstring "AB123", textsystem "X" and textdirection 2, the
    ''' result is "AB123 (X) [ X | FAR ]". The system appears both in parentheses and in the bracket
    ''' list, and direction 1 gives "NEAR".
    ''' </summary>
    Public Function ToEventData() As String
        Dim plate As String = Me.textstring
        If Me.textsystem <> "" Then plate &= " " & "(" & Me.textsystem & ")"
        Dim data As New List(Of String)
        If Me.textsystem <> "" Then data.Add(Me.textsystem)
        If Me.carbrand <> "" Then data.AddRange({Me.carbrand, Me.carmodel, Me.carcolor})
        If Me.textdirection > 0 Then data.Add(CStr(Choose(Me.textdirection, "NEAR", "FAR")))
        If data.Count > 0 Then plate &= " " & "[ " & String.Join(" | ", data.ToArray) & " ]"
        Return plate
    End Function

    Public Function ToParamsData() As String
        ' Quality is scaled by 100 and rounded by CInt, which rounds halves to even. For example,
        ' 0.875 gives 87.5, which becomes 88.
        Return Me.GetAbsoluteRect.ToString & " " & Converter.ToString(CInt(Me.textquality * 100))
    End Function

End Class

Public Class WagonItem

    Inherits TextItem

    ''' <summary>
    ''' Defaults to True, so an 11-token record without the flag parses as valid.
    ''' </summary>
    Public wagoniscrcvalid As Boolean = True

    Public Sub New()
        MyBase.New()
        type = "W"c
    End Sub

    Public Overrides Function ToString() As String
        ' Unlike LicenseItem, every field is always written, direction and flag included, so the
        ' output is always 12 tokens.
        Return StringHelper.SafeJoin(StringSplitOptions.None, type, Converter.ToString(textid), textstring, Converter.ToString(texttotalchars), Converter.ToString(textquality), Converter.ToString(textleft), Converter.ToString(texttop), Converter.ToString(textright), Converter.ToString(textbottom), Converter.ToString(textreadtime), Converter.ToString(textdirection), Converter.ToString(wagoniscrcvalid))
    End Function

    Public Overloads Shared Function FromString(ByVal source As String) As WagonItem
        ' Tokens 1 to 10 are required, and fewer raises IndexOutOfRangeException. The CRC flag at
        ' token 11 is read only when present.
        Dim tokens() As String = StringHelper.SafeSplit(StringSplitOptions.None, source)
        Dim item As New WagonItem
        item.textid = Converter.ToInteger(tokens(1), True)
        item.textstring = tokens(2)
        item.texttotalchars = Converter.ToInteger(tokens(3), True)
        item.textquality = Converter.ToDouble(tokens(4), True)
        item.textleft = Converter.ToInteger(tokens(5), True)
        item.texttop = Converter.ToInteger(tokens(6), True)
        item.textright = Converter.ToInteger(tokens(7), True)
        item.textbottom = Converter.ToInteger(tokens(8), True)
        item.textreadtime = Converter.ToLong(tokens(9), True)
        item.textdirection = Converter.ToInteger(tokens(10), True)
        If tokens.Length >= 12 Then
            item.wagoniscrcvalid = Converter.ToBool(tokens(11), True)
        End If
        Return item
    End Function

    Public Function ToEventData() As String
        Dim text As String = Me.textstring
        Dim data As New List(Of String)
        ' The direction is shifted by 2 before Choose, so direction 3 gives LEFT and direction 4
        ' gives RIGHT.
        If Me.textdirection > 0 Then data.Add(CStr(Choose(Me.textdirection - 2, "LEFT", "RIGHT")))
        ' FAIL is added only when the parsed or supplied flag is False.
        If Not Me.wagoniscrcvalid Then data.Add("FAIL")
        If data.Count > 0 Then text &= " " & "[ " & String.Join(" | ", data.ToArray) & " ]"
        Return text
    End Function

End Class

Public Class ServerMotionItem

    Inherits MetaItem

    Public servermotionlevel As Integer
    Public servermotionthreshold As Integer

    Public Sub New()
        type = "N"c
    End Sub

    Public Overrides Function ToString() As String
        Return type & " " & Converter.ToString(servermotionlevel) & " " & Converter.ToString(servermotionthreshold)
    End Function

    Public Overloads Shared Function FromString(ByVal source As String) As ServerMotionItem
        ' Needs at least three tokens: the prefix, level and threshold.
        Dim tokens() As String = StringHelper.SafeSplit(StringSplitOptions.None, source)
        Dim item As New ServerMotionItem
        item.servermotionlevel = Converter.ToInteger(tokens(1), True)
        item.servermotionthreshold = Converter.ToInteger(tokens(2), True)
        Return item
    End Function

End Class

Public Class QualityItem

    Inherits MetaItem

    Public qualitystatus As Integer
    Public qualitylevel As Integer

    Public Sub New()
        type = "Q"c
    End Sub

    Public Overrides Function ToString() As String
        Return type & " " & Converter.ToString(qualitystatus) & " " & Converter.ToString(qualitylevel)
    End Function

    Public Overloads Shared Function FromString(ByVal source As String) As QualityItem
        ' Needs at least three tokens: the prefix, status and level.
        Dim tokens() As String = StringHelper.SafeSplit(StringSplitOptions.None, source)
        Dim item As New QualityItem
        item.qualitystatus = Converter.ToInteger(tokens(1), True)
        item.qualitylevel = Converter.ToInteger(tokens(2), True)
        Return item
    End Function

End Class

Public Module MaskHelper

    Public Function GetDefaultMaskS() As String
        ' Same text as ConvertMask(GetDefaultMaskA()): 150 bytes of FF, written as two hex digits
        ' each.
        Return StrDup(300, "F"c)
    End Function

    Public Function GetDefaultMaskA() As Byte()
        ' Upper bound 149 makes 150 elements, which every ConvertMask overload also assumes.
        Dim result(149) As Byte
        For i As Integer = 0 To 149
            result(i) = &HFF
        Next
        Return result
    End Function

    Public Function ConvertMask(ByVal mask As String) As Byte()
        Dim result(149) As Byte
        For i As Integer = 0 To 149
            ' Each byte comes from two hex characters, so the mask must have at least 300
            ' characters. Otherwise Substring raises ArgumentOutOfRangeException, and characters
            ' past 300 are ignored. Both letter cases are accepted.
            result(i) = Convert.ToByte(mask.Substring(i * 2, 2), 16)
        Next
        Return result
    End Function

    Public Function ConvertMask(ByVal mask As Byte()) As String
        ' A Nothing mask yields "". An array shorter than 150 raises IndexOutOfRangeException in
        ' the loop.
        If mask Is Nothing Then Return ""
        Dim result As New Text.StringBuilder(300)
        For i As Integer = 0 To 149
            ' Hex drops leading zeros, so PadLeft keeps two uppercase digits per byte. For
            ' example, 10 gives "A", which is padded to "0A".
            result.Append(Hex(mask(i)).PadLeft(2, "0"c))
        Next
        Return result.ToString
    End Function

End Module
