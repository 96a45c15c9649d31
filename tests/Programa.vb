' Runs the tests of this assembly on the main thread (forms and dialogs need it), prints each
' failure and ends with a line of counts; the exit code is 1 when a test fails.
Imports NUnit.Framework.Api
Imports NUnit.Framework.Interfaces
Imports NUnit.Framework.Internal

Module Programa
    Function Main() As Integer
        Ayudas.ResponderDialogos()
        Dim ejecutor As New NUnitTestAssemblyRunner(New DefaultTestAssemblyBuilder())
        ejecutor.Load(GetType(Programa).Assembly, New Dictionary(Of String, Object) From {{"RunOnMainThread", True}})
        Dim resultado = ejecutor.Run(TestListener.NULL, TestFilter.Empty)
        InformarFallos(resultado)
        Console.WriteLine(resultado.PassCount & " passed, " & resultado.FailCount & " failed")
        Return If(resultado.FailCount = 0 AndAlso resultado.PassCount > 0, 0, 1)
    End Function

    Private Sub InformarFallos(ByVal resultado As ITestResult)
        If Not resultado.HasChildren AndAlso resultado.FailCount > 0 Then
            Console.WriteLine("FAILED " & resultado.FullName & ": " & resultado.Message & vbLf & resultado.StackTrace)
        End If
        For Each hijo In resultado.Children
            InformarFallos(hijo)
        Next
    End Sub
End Module
