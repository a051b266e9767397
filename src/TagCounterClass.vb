' Counts how often each tag value occurs across many files and reports the most frequent non-blank
' one. AddTagValue finds a matching entry, ignoring case because of Option Compare Text, or
' creates one, and then increments its count. GetCommonTag sorts by count and scans from the
' highest.
Option Compare Text

Public Class TagCounterClass
    'from many files counting if tag is same
    Public Class TagInfo
        Implements IComparable(Of TagInfo)
        Public TagValue As String
        Public Count As Int32

        Public Function CompareTo(other As TagInfo) As Integer Implements IComparable(Of TagInfo).CompareTo
            ' Orders by count ascending, so after sorting the most frequent value is at the end.
            Return Me.Count - other.Count
        End Function
    End Class

    Private TagList As New List(Of TagInfo)

    Public Sub AddTagValue(ByVal Value As String)
        Dim wTagInfo As TagInfo = Nothing

        For Each TagInfoMember As TagInfo In TagList
            If TagInfoMember.TagValue = Value Then
                wTagInfo = TagInfoMember
                Exit For
            End If
        Next

        If wTagInfo Is Nothing Then
            wTagInfo = New TagInfo
            TagList.Add(wTagInfo)
            wTagInfo.TagValue = Value
        End If

        wTagInfo.Count += 1
    End Sub

    Public Function GetCommonTag() As String
        ' List.Sort does not keep the order of equal elements, so which of two equally common
        ' values wins is not fixed.
        TagList.Sort()

        For i As Int32 = TagList.Count - 1 To 0 Step -1
            ' Blank or whitespace-only values are passed over even when most common; "" is
            ' returned when no other value was added.
            If Not Trim(TagList(i).TagValue) = "" Then
                Return TagList(i).TagValue
            End If
        Next

        Return ""
    End Function

End Class
