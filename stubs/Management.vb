' Stand-in for Windows' WMI service (System.Management). A query "SELECT * FROM <class>" reads
' <class>.txt from the folder that the environment variable WMI_DATA names: tab-separated, the
' first line names the properties and each further line is one object. An empty field, or a
' property the file does not name, reads as Nothing. Without the variable or the file, the query
' finds nothing.
Namespace System.Management
    Public Class ManagementObjectSearcher
        Implements IDisposable
        Private queryString As String

        Public Sub New(query As String)
            queryString = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim retValue As New ManagementObjectCollection
            Dim className As String = Text.RegularExpressions.Regex.Match(queryString, "\bFROM\s+(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            Dim folder As String = Environment.GetEnvironmentVariable("WMI_DATA")

            If String.IsNullOrEmpty(folder) OrElse className = "" Then
                Return retValue
            End If

            Dim dataFile As String = IO.Path.Combine(folder, className & ".txt")
            If Not IO.File.Exists(dataFile) Then
                Return retValue
            End If

            Dim lines() As String = IO.File.ReadAllLines(dataFile)
            If lines.Length > 0 Then
                Dim names() As String = lines(0).Split(vbTab(0))
                For i As Integer = 1 To lines.Length - 1
                    If lines(i) <> "" Then
                        retValue.Add(New ManagementObject(names, lines(i).Split(vbTab(0))))
                    End If
                Next
            End If

            Return retValue
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' What a query found. Nothing here holds a resource, so Dispose has nothing to release.
    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObject
        Private properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(names() As String, fields() As String)
            For i As Integer = 0 To Math.Min(names.Length, fields.Length) - 1
                If fields(i) <> "" Then
                    properties(names(i)) = fields(i)
                End If
            Next
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim retValue As Object = Nothing
                properties.TryGetValue(name, retValue)
                Return retValue
            End Get
        End Property
    End Class
End Namespace
