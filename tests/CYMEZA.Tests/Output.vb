Imports System.Text.RegularExpressions

''' <summary>Reads what a conversion wrote: SXF feature records and DXF entities.</summary>
Module Output
    ''' <summary>The arguments of every SXF record of one kind, as numbers where they are numbers.</summary>
    Function Sxf(ByVal file As String, ByVal feature As String) As List(Of String())
        Dim found As New List(Of String())
        For Each m As Match In Regex.Matches(IO.File.ReadAllText(file), "= " & feature & "\((.*)\)\r?\n")
            ' Commas inside a list "(x0,x1,...)" do not separate arguments.
            found.Add(Regex.Split(m.Groups(1).Value, ",(?![^(]*\))").Select(Function(a) a.Trim("'"c, "\"c)).ToArray())
        Next
        Return found
    End Function

    ''' <summary>Every DXF entity of one kind in the ENTITIES section, as its group code and value pairs.</summary>
    Function Dxf(ByVal file As String, ByVal entity As String) As List(Of Dictionary(Of Integer, String))
        Dim lines As String() = IO.File.ReadAllLines(file)
        Dim found As New List(Of Dictionary(Of Integer, String))
        Dim current As Dictionary(Of Integer, String) = Nothing
        Dim inEntities As Boolean = False
        For i As Integer = 0 To lines.Length - 2 Step 2
            Dim code As Integer = CInt(lines(i).Trim()), value As String = lines(i + 1).Trim()
            If code = 2 AndAlso value = "ENTITIES" Then inEntities = True
            If Not inEntities Then Continue For
            If code = 0 Then
                current = Nothing
                If value = entity Then current = New Dictionary(Of Integer, String) : found.Add(current)
            ElseIf current IsNot Nothing AndAlso Not current.ContainsKey(code) Then
                current(code) = value
            End If
        Next
        Return found
    End Function

    Function Num(ByVal text As String) As Double
        Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
