' Converts lists of objects to separator-delimited text and back, using reflection. CsvSerializer
' takes T's public instance properties that lack CsvIgnoreAttribute, sorts them by name, and that
' list sets the column order for both the header and each row. Serialize writes a header plus one
' line per item to the stream. Deserialize maps each column back to a property by its header name
' and converts the text with TypeDescriptor converters. Separator and Replacement must be set
' before either call.
Imports System.Data.SqlClient
Imports ZalsaLio.Integration
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Text

Partial Public Module SymbrioIntegration
#Region "headerClasses"
    Public Class SymbrioAccountRef
        Public Property Reference As String
        <XmlAttribute>
        Public Property AccountType As String
    End Class

#End Region

    Public Class CsvSerializer(Of T As {Class, New})
        Public Property Separator As Char
        Public Property Replacement As String
        Public Property Properties As List(Of System.Reflection.PropertyInfo)
        Public Sub New()
            Me.New(True)
        End Sub

        Public Property FileHasHeader As Boolean

        Public Sub New(hasHeader As Boolean)
            ' Sorting by Name fixes the column order, so the written header and the row values
            ' always line up.
            Properties = (From prop In GetType(T).GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.GetProperty Or System.Reflection.BindingFlags.SetProperty
                                              ).Where(Function(a) a.GetCustomAttribute(Of CsvIgnoreAttribute)() Is Nothing
                                              ).OrderBy(Function(a) a.Name
                                              ) Select prop).ToList
            FileHasHeader = hasHeader
        End Sub

        Private Function GetHeader() As String
            Dim header = (From prop In Properties Select prop.Name).ToArray()
            Return String.Join(Separator.ToString(), header)
        End Function

        Public Sub Serialize(ByRef stream As Stream, ByRef data As IList(Of T))
            Dim sb = New StringBuilder()
            Dim bufList = New List(Of String)()

            'The Header
            sb.AppendLine(GetHeader())

            '# Rows
            For Each row In data
                bufList.Clear()
                For Each prop In Properties
                    Dim val = prop.GetValue(row)
                    ' Nothing becomes an empty field. Each separator inside a value is swapped for
                    ' Replacement so the row still splits into the right number of columns. With
                    ' Separator ";" and Replacement "|", "a;b" is written as "a|b", and
                    ' Deserialize turns it back into "a;b".
                    Dim val2 = If(val Is Nothing, "", val.ToString().Replace(Separator.ToString(), Replacement))
                    bufList.Add(val2)
                Next
                sb.AppendLine(String.Join(Separator.ToString(), bufList.ToArray()))
            Next

            Using streamWriter = New StreamWriter(stream)
                ' Trim drops the line break left by the final AppendLine. Disposing the writer
                ' also closes the caller's stream.
                streamWriter.Write(sb.ToString().Trim())
            End Using
        End Sub

        Public Function Deserialize(stream As Stream) As IList(Of T)
            'Read CSVfile
            Dim header As String() 'Split header to get columns
            Dim lines As String() 'Split the lines, for optimized speed
            Try
                Using streamReader = New StreamReader(stream)
                    If FileHasHeader Then
                        ' Header names must match property names exactly, or the First lookup
                        ' below throws.
                        header = streamReader.ReadLine().Split(Separator)
                    Else
                        header = GetHeader.Split(Separator)
                    End If
                    Dim rest = streamReader.ReadToEnd()
                    ' Rows split only on Environment.NewLine. An empty remainder gives zero rows,
                    ' but a trailing line break leaves a blank last line, which is rejected below.
                    lines = If(rest.Length = 0, New String() {}, rest.Split({Environment.NewLine},
                                                     StringSplitOptions.None
                                                     ))
                End Using
            Catch ex As Exception
                ' Wraps any read failure, such as a stream with no header line, where ReadLine
                ' returns Nothing.
                Throw New InvalidCsvFormatException("The CSV File is Invalid. Se Inner Exception for more information", ex)
            End Try

            Dim buf = New List(Of T)()
            For linecount = 0 To lines.Length - 1
                Dim line = lines(linecount)
                ' The reported number is zero-based and counts from the first line after the
                ' header.
                If String.IsNullOrWhiteSpace(line) Then 'First check if the line is valid
                    Throw New InvalidCsvFormatException(
                        $"Error: Empty line at line number: {linecount}")
                End If
                Dim columns = line.Split(Separator)
                Dim item = Activator.CreateInstance(Of T)() 'Create a new instance of the object

                'If the CSV is a valid line, serialize all columns
                For columnCount = 0 To columns.Length - 1
                    Dim column = columns(columnCount)
                    'Get the header name from "MyName"->MyName
                    Dim headerName = header(columnCount)
                    'Convert string to the correct object and push it.
                    column = column.Replace(Replacement, Separator.ToString())
                    Dim prop = Properties.First(Function(a) a.Name = headerName)
                    ' The converter parses the text into the property's type, so "42" becomes 42
                    ' for an Integer property.
                    Dim val = ComponentModel.TypeDescriptor.GetConverter(prop.PropertyType).ConvertFrom(column)
                    prop.SetValue(item, val)
                Next
                buf.Add(item)
            Next
            Return buf
        End Function

    End Class

    ''' <summary>
    ''' Marks a property that must not become a column in either direction.
    ''' </summary>
    Public Class CsvIgnoreAttribute
        Inherits Attribute
    End Class


    ''' <summary>
    ''' Raised for streams that cannot be read and for blank data lines.
    ''' </summary>
    Public Class InvalidCsvFormatException
        Inherits Exception

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

End Module
