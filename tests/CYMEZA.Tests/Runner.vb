Imports System.Reflection

''' <summary>
''' Runs every Public Sub of the modules whose names end in "Tests", each on this (the UI) thread,
''' and prints "N passed, N failed". "--child NAME DIR" runs one scenario of Scenarios instead, for
''' the jobs that end the program.
''' </summary>
Module Runner
    <STAThread>
    Sub Main(ByVal args As String())
        If args.Length = 3 AndAlso args(0) = "--child" Then
            GetType(Scenarios).GetMethod(args(1)).Invoke(Nothing, New Object() {args(2)})
            Return
        End If
        Dim passed As Integer = 0, failed As Integer = 0
        For Each t As Type In GetType(Runner).Assembly.GetTypes()
            If Not t.Name.EndsWith("Tests") Then Continue For
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                If m.ReturnType IsNot GetType(Void) OrElse m.GetParameters().Length > 0 Then Continue For
                If args.Length > 0 AndAlso Not m.Name.Contains(args(0)) Then Continue For
                Try
                    m.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & t.Name & "." & m.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.ToString())
                Finally
                    Harness.CloseForm()
                    Harness.DeleteFolders()
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Environment.Exit(If(failed = 0 AndAlso passed > 0, 0, 1))
    End Sub
End Module
