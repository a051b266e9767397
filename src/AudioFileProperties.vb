''' <summary>
''' Stores the input file path in a private field and as an "Input File" entry of the inherited
''' property list, and sorts instances by that path.
''' </summary>
Public Class AudioFileProperties
    Inherits PropertyListClass
    Implements IComparable(Of AudioFileProperties)


    Public Property InputFile As String
        Set(ByVal value As String)
            Me.wInputFile = value
            Me.Add("Input File", value)
        End Set
        Get
            Return Me.wInputFile
        End Get
    End Property

    Private wInputFile As String

    Public Function CompareTo(other As AudioFileProperties) As Integer Implements IComparable(Of AudioFileProperties).CompareTo
        ' String.CompareTo is culture-sensitive, and it throws if this instance's path was never
        ' set.
        Return Me.wInputFile.CompareTo(other.InputFile)
    End Function
End Class
