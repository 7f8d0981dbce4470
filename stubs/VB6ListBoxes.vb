' Stand-in for the VB6 compatibility library's DriveListBox, DirListBox and FileListBox
' (Microsoft.VisualBasic.Compatibility.VB6), which this machine does not have. Only the members
' that the program uses are here, and they read the real file system.
Imports System.IO
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Friend Module PathText
        ' The program builds Windows paths ("\" for the root, "X:" for a drive); on this machine
        ' they are read with the local separator.
        Function Local(ByVal value As String) As String
            Return value.Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Module

    ''' <summary>The drives, each as "X:"; setting Drive selects the one with that first letter.</summary>
    Public Class DriveListBox
        Inherits ComboBox

        Public Sub New()
            DropDownStyle = ComboBoxStyle.DropDownList
            For Each d As String In Environment.GetLogicalDrives()
                Dim name As String = d.Substring(0, 1).ToLowerInvariant() & ":"
                If Not Items.Contains(name) Then Items.Add(name)
            Next
        End Sub

        Public Property Drive As String
            Get
                Return CStr(SelectedItem)
            End Get
            Set(ByVal value As String)
                Dim name As String = value.Substring(0, 1).ToLowerInvariant() & ":"
                Dim i As Integer = Items.IndexOf(name)
                If i < 0 Then Throw New IOException("Device unavailable: " & value)
                SelectedIndex = i
            End Set
        End Property
    End Class

    ''' <summary>The open folder's parent and subfolders; a double-click opens one.</summary>
    Public Class DirListBox
        Inherits ListBox

        Public Event Change As EventHandler
        Private _path As String = Directory.GetCurrentDirectory()
        Private ReadOnly _folders As New List(Of String)

        Public Sub New()
            Fill()
        End Sub

        Public Property Path As String
            Get
                Return _path
            End Get
            Set(ByVal value As String)
                Dim full As String
                If value.Length = 2 AndAlso value.EndsWith(":") Then
                    ' "X:" is the current folder of that drive, as in VB6.
                    full = Directory.GetCurrentDirectory()
                    If Not full.StartsWith(value.Substring(0, 1), StringComparison.OrdinalIgnoreCase) Then full = Local(value & "\")
                Else
                    full = System.IO.Path.GetFullPath(Local(value))
                End If
                If Not Directory.Exists(full) Then Throw New DirectoryNotFoundException(value)
                If full = _path Then Return
                _path = full
                Fill()
                RaiseEvent Change(Me, EventArgs.Empty)
            End Set
        End Property

        Private Sub Fill()
            Items.Clear()
            _folders.Clear()
            Dim parent As DirectoryInfo = Directory.GetParent(_path)
            If parent IsNot Nothing Then _folders.Add(parent.FullName) : Items.Add("..")
            Dim subs As String() = {}
            Try
                subs = Directory.GetDirectories(_path)
            Catch ex As UnauthorizedAccessException
            End Try
            Array.Sort(subs, StringComparer.OrdinalIgnoreCase)
            For Each d As String In subs
                _folders.Add(d)
                Items.Add(System.IO.Path.GetFileName(d))
            Next
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            MyBase.OnDoubleClick(e)
            If SelectedIndex >= 0 Then Path = _folders(SelectedIndex)
        End Sub
    End Class

    ''' <summary>The files of Path that fit Pattern ("*.a; *.b"); FileName is the selected one.</summary>
    Public Class FileListBox
        Inherits ListBox

        Private _path As String = Directory.GetCurrentDirectory()
        Private _pattern As String = "*.*"

        Public Property Path As String
            Get
                Return _path
            End Get
            Set(ByVal value As String)
                _path = System.IO.Path.GetFullPath(Local(value))
                Fill()
            End Set
        End Property

        Public Property Pattern As String
            Get
                Return _pattern
            End Get
            Set(ByVal value As String)
                _pattern = value
                Fill()
            End Set
        End Property

        Public ReadOnly Property FileName As String
            Get
                If SelectedIndex < 0 Then Return ""
                Return CStr(SelectedItem)
            End Get
        End Property

        Private Sub Fill()
            Items.Clear()
            If Not Directory.Exists(_path) Then Return
            Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each p As String In _pattern.Split(";"c)
                For Each f As String In Directory.GetFiles(_path, p.Trim())
                    names.Add(System.IO.Path.GetFileName(f))
                Next
            Next
            For Each n As String In names
                Items.Add(n)
            Next
        End Sub
    End Class

End Namespace
