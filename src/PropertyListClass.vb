' Keeps named settings as text and saves or loads them as indented XML. Typed Add overloads turn
' integers, booleans and doubles into strings, and the typed properties of each entry read them
' back. Each Add deletes an existing entry of the same name first, so while entries are added only
' through Add a name occurs once. The XML serializer skips the live Properties list. SaveToFile
' therefore copies it into PropertiesArray before serializing, and LoadFromFile moves the
' deserialized array back into the list. Option Compare Text makes every string comparison here
' case-insensitive, including name lookups.
Option Compare Text
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

<Serializable()> _
Public Class PropertyListClass
    ''' <summary>
    ''' Holds data only while a save or load is in progress; it is Nothing otherwise.
    ''' </summary>
    Public PropertiesArray() As PropertyClass

    <Xml.Serialization.XmlIgnore()> Public Properties As New List(Of PropertyClass)

''' <summary>
''' One named value stored as a string; the typed views are excluded from XML, so only the name and
''' the value text are written.
''' </summary>
Public Class PropertyClass
        Public PropertyName As String
        Public PropertyValue As String

        <Xml.Serialization.XmlIgnore()> Public Property BooleanValue() As Boolean
            Get
                ' With text comparison, "True" or "TRUE" also read as true; any other text,
                ' including an empty value, reads as false.
                If Me.PropertyValue = "true" Then
                    Return True
                End If
                Return False
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Me.PropertyValue = "true"
                Else
                    Me.PropertyValue = "false"
                End If
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> Public Property IntegerValue() As Int32
            Get
                ' CInt throws on text that is not a number, such as an empty value.
                Return CInt(Me.PropertyValue)
            End Get
            Set(ByVal value As Int32)
                ' Implicit conversion to text of the integer's digits.
                Me.PropertyValue = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> Public Property FloatValue() As Double
            Get
                ' Val reads only a leading number with a dot as decimal separator and returns 0
                ' when there is none, so it never throws.
                Return Val(Me.PropertyValue)
            End Get
            Set(ByVal value As Double)
                ' Str writes a dot separator and a leading space for non-negative values, e.g. "
                ' 1.5", which Val reads back unchanged.
                Me.PropertyValue = Str(value)
            End Set
        End Property

    End Class

    Public Sub Add(ByVal PropertyName As String, ByVal Value As String)
        Dim wNewProperty As New PropertyClass
        wNewProperty.PropertyName = PropertyName
        wNewProperty.PropertyValue = Value

        ' Removing first keeps names unique; the new entry always goes to the end of the list.
        DeleteProperty(PropertyName)
        Properties.Add(wNewProperty)
    End Sub

    Public Sub Add(ByVal PropertyName As String, ByVal Value As Int32)
        Dim wNewProperty As New PropertyClass
        wNewProperty.PropertyName = PropertyName
        wNewProperty.IntegerValue = Value

        DeleteProperty(PropertyName)
        Properties.Add(wNewProperty)
    End Sub

    Public Sub Add(ByVal PropertyName As String, ByVal Value As Boolean)
        Dim wNewProperty As New PropertyClass
        wNewProperty.PropertyName = PropertyName
        wNewProperty.BooleanValue = Value

        DeleteProperty(PropertyName)
        Properties.Add(wNewProperty)
    End Sub

    Public Sub Add(ByVal PropertyName As String, ByVal Value As Double)
        Dim wNewProperty As New PropertyClass
        wNewProperty.PropertyName = PropertyName
        wNewProperty.FloatValue = Value

        DeleteProperty(PropertyName)
        Properties.Add(wNewProperty)
    End Sub

    Public Function PropertyExists(ByVal Name As String) As Boolean
        For Each CurProperty As PropertyClass In Properties
            If CurProperty.PropertyName = Name Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function GetPropertyObj(ByVal Name As String) As PropertyClass
        For Each CurProperty As PropertyClass In Properties
            If CurProperty.PropertyName = Name Then
                Return CurProperty
            End If
        Next

        Return Nothing
    End Function

    Public Function DeleteProperty(ByVal Name As String) As Boolean
        For Each CurProperty As PropertyClass In Properties
            If CurProperty.PropertyName = Name Then
                ' Returning right after Remove ends the loop before the changed list is enumerated
                ' again; only the first match is removed.
                Properties.Remove(CurProperty)
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The getter returns "" for an unknown name, and the setter changes only an existing entry and
    ''' does nothing for an unknown one, so new names must go through Add.
    ''' </summary>
    Default Public Property [Property](ByVal Name As String) As String
        Get
            For Each CurProperty As PropertyClass In Properties
                If CurProperty.PropertyName = Name Then
                    Return CurProperty.PropertyValue
                End If
            Next

            Return ""
        End Get
        Set(ByVal value As String)
            For Each CurProperty As PropertyClass In Properties
                If CurProperty.PropertyName = Name Then
                    CurProperty.PropertyValue = value
                    Exit Property
                End If
            Next
        End Set
    End Property


    Public Function SaveToFile(ByVal FilePath As String) As Boolean
        ' Snapshot taken because the serializer writes the array, not the ignored list.
        PropertiesArray = Properties.ToArray()

        Dim writer As XmlWriter = Nothing
        Try
            Dim settings As New XmlWriterSettings()
            settings.Indent = True
            writer = XmlWriter.Create(FilePath, settings)

            Dim serializer As System.Xml.Serialization.XmlSerializer = New XmlSerializer(Me.GetType)
            serializer.Serialize(writer, Me)
            writer.Close()

            ' Cleared in both paths so the array does not hold a stale copy after saving.
            PropertiesArray = Nothing

            Return True
        Catch ex As Exception
            PropertiesArray = Nothing
            Try
                If writer IsNot Nothing Then writer.Close()
            Catch ex2 As Exception
            End Try

            ' Errors are swallowed and reported only as False.
            Return False
        End Try
    End Function

    Private Sub Load_ConvertList()
        Properties.Clear()
        ' Rebuilds the live list from what the serializer filled in.
        Properties.AddRange(PropertiesArray)

        PropertiesArray = Nothing
    End Sub

    Public Shared Function LoadFromFile(ByVal FilePath As String) As PropertyListClass
        Dim wList As New PropertyListClass

        If File.Exists(FilePath) Then
            Dim reader As XmlReader = Nothing
            Try
                reader = XmlReader.Create(FilePath)
                Dim serializer As XmlSerializer = New XmlSerializer(wList.GetType)
                ' Deserialization creates a new instance, which replaces the empty one made above.
                wList = CType(serializer.Deserialize(reader), PropertyListClass)
                reader.Close()

                wList.Load_ConvertList()

                Return wList
            Catch ex As Exception
                If reader IsNot Nothing Then reader.Close()
                ' Both an unreadable file and a missing one yield Nothing, so callers must check
                ' the result.
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

End Class
