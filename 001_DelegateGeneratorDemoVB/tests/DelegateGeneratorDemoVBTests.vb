Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class DelegateGeneratorDemoVBTests

    ''' <summary>Collects garbage at each line, while native code holds the registered callback.</summary>
    Private Class CollectingWriter
        Inherits StringWriter

        Public Overrides Sub WriteLine(ByVal value As String)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            MyBase.WriteLine(value)
        End Sub
    End Class

    <Fact>
    Public Sub MainPrintsTenCallbacksForEachDelegate()
        Dim output As New CollectingWriter()
        Dim original As TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            ' Passing Nothing as the arguments works only if the entry point takes no parameters;
            ' the Finally block restores the console even when Main throws.
            Assembly.Load("DelegateGeneratorDemoVB").EntryPoint.Invoke(Nothing, Nothing)
        Finally
            System.Console.SetOut(original)
        End Try

        Dim expected As New List(Of String) From {"Testing generated delegate..."}
        Dim i As Integer
        ' The count runs on from 1 to 20 across both delegates, with the direct-usage header
        ' placed after the tenth line.
        For i = 1 To 20
            expected.Add("Callback invoked for " & i & " time")
            If i = 10 Then expected.Add("Testing direct delegate usage...")
        Next
        ' RemoveEmptyEntries drops the empty piece after the final newline, so only the written
        ' lines are compared.
        Assert.Equal(expected, output.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
    End Sub

End Class
