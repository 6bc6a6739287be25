' Runs every Public Shared Sub of the classes whose names end in "Tests" and prints
' "N passed, N failed".
Module Program
    Function Main(args As String()) As Integer
        Dim intPassed As Integer = 0
        Dim intFailed As Integer = 0
        ' Test classes run in name order: ApiTests, DatabaseTests, EmailTests. Within each class,
        ' MetadataToken orders the public parameterless Shared methods as declared, and methods
        ' that are private or take parameters are skipped.
        For Each t In GetType(Program).Assembly.GetTypes().Where(Function(x) x.Name.EndsWith("Tests")).OrderBy(Function(x) x.Name)
            For Each m In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Where(Function(x) x.GetParameters().Length = 0).OrderBy(Function(x) x.MetadataToken)
                Try
                    m.Invoke(Nothing, Nothing)
                    intPassed += 1
                    Console.WriteLine("PASS " & t.Name & "." & m.Name)
                Catch ex As Reflection.TargetInvocationException
                    intFailed += 1
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(intPassed & " passed, " & intFailed & " failed")
        ' The exit code is 1 when any test failed.
        Return If(intFailed = 0, 0, 1)
    End Function
End Module
