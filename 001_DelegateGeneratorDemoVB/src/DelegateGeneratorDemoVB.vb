' Registers a managed callback with a native library twice, first through a delegate from
' DelegateGenerator.CreateDelegate and then by passing the original delegate directly, and after
' each registration has native code invoke it ten times.
Imports System.Runtime.InteropServices

Module DelegateGeneratorDemoVB

    Delegate Sub CallbackDelegate(ByVal count As Integer)

    <DllImport("TestLib.dll", EntryPoint:="SetCallback", CallingConvention:=CallingConvention.Cdecl)> _
    Public Sub SetCallback(ByVal callback As MulticastDelegate)
    End Sub

    <DllImport("TestLib.dll", EntryPoint:="InvokeCallback", CallingConvention:=CallingConvention.Cdecl)> _
    Public Sub InvokeCallback()
    End Sub

    ' Keeps the generated delegate alive while native code holds its pointer.
    Private generatedCallback As MulticastDelegate

    ''' <summary>
    ''' Overload resolution sends a CallbackDelegate argument here instead of to the native import.
    ''' </summary>
    Sub SetCallback(ByVal callback As CallbackDelegate)
        generatedCallback = App.Runtime.InteropServices.DelegateGenerator.CreateDelegate(callback)
        SetCallback(generatedCallback)
    End Sub

    Sub Main()
        Dim theDelegate As New CallbackDelegate(AddressOf Callback)

        Console.WriteLine("Testing generated delegate...")
        SetCallback(theDelegate)

        ' The Try wraps the whole loop, so the first exception prints and skips the remaining
        ' invocations.
        Try
            Dim i As Integer
            ' 0 To 9 is inclusive, giving ten native invocations.
            For i = 0 To 9
                InvokeCallback()
            Next
        Catch e As Exception
            Console.WriteLine(e)
        End Try

        Console.WriteLine("Testing direct delegate usage...")
        ' Casting to MulticastDelegate selects the native import directly, bypassing the
        ' generator.
        SetCallback(CType(theDelegate, MulticastDelegate))

        Try
            Dim i As Integer
            For i = 0 To 9
                InvokeCallback()
            Next
        Catch e As Exception
            Console.WriteLine(e)
        End Try
    End Sub

    Sub Callback(ByVal count As Integer)
        Console.WriteLine("Callback invoked for " & count & " time")
    End Sub

End Module
