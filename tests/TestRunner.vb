Imports System.Reflection

''' <summary>
''' Runs every public shared Sub of the classes named ...Tests, on the UI thread, and ends with the
''' line "N passed, N failed". Arguments, if any, pick tests whose "Class.Method" name contains one.
''' </summary>
Module TestRunner
    <STAThread()>
    Function Main(ByVal Args() As String) As Integer
        Dim Passed, Failed As Integer
        For Each TestClass As Type In GetType(TestRunner).Assembly.GetTypes().Where(Function(t) t.Name.EndsWith("Tests")).OrderBy(Function(t) t.Name)
            For Each Test As MethodInfo In TestClass.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                Dim Name As String = TestClass.Name & "." & Test.Name
                If Args.Length > 0 AndAlso Not Args.Any(Function(a) Name.Contains(a)) Then Continue For
                Try
                    Test.Invoke(Nothing, Nothing)
                    Passed += 1
                    Console.WriteLine("PASS " & Name)
                Catch ex As TargetInvocationException
                    Failed += 1
                    Console.WriteLine("FAIL " & Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        Return If(Failed = 0, 0, 1)
    End Function
End Module

Module Assert
    Sub IsTrue(ByVal Condition As Boolean, ByVal Message As String)
        If Not Condition Then Throw New Exception(Message)
    End Sub

    Sub AreEqual(ByVal Expected As Object, ByVal Actual As Object, Optional ByVal What As String = "value")
        If Not Object.Equals(Expected, Actual) Then Throw New Exception(What & ": expected <" & CStr(Expected) & "> but was <" & CStr(Actual) & ">")
    End Sub
End Module
