/*
 * Runs the demo's entry point with the console redirected to a writer that forces a full garbage
 * collection before every line, then checks the exact printed lines. A second test checks that the
 * generated delegate has its own Cdecl-marked type and still runs the wrapped lambda.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using App.Runtime.InteropServices;
using Xunit;

public class DelegateGeneratorDemoTests
{
    /// <summary>Collects garbage at each line, while native code holds the registered callback.</summary>
    class CollectingWriter : StringWriter
    {
        public override void WriteLine( string value )
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            base.WriteLine( value );
        }
    }

    [Fact]
    public void MainPrintsTenCallbacksForEachDelegate()
    {
        var output = new CollectingWriter();
        TextWriter original = Console.Out;
        Console.SetOut( output );
        try {
            typeof( DelegateGeneratorDemo.DelegateGeneratorDemo ).Assembly.EntryPoint
                .Invoke( null, new object[] { new string[0] } );
        } finally {
            // Restoring in finally keeps a throwing entry point from leaving later tests writing
            // into this writer.
            Console.SetOut( original );
        }

        // The count runs on from 11 after the second header, so both phases share one counter.
        var expected = new[] { "Testing generated delegate..." }
            .Concat( Enumerable.Range( 1, 10 ).Select( n => "Callback invoked for " + n + " time" ) )
            .Append( "Testing direct delegate usage..." )
            .Concat( Enumerable.Range( 11, 10 ).Select( n => "Callback invoked for " + n + " time" ) );
        // RemoveEmptyEntries drops the empty piece after the final newline.
        Assert.Equal( expected, output.ToString().Split( Environment.NewLine, StringSplitOptions.RemoveEmptyEntries ) );
    }

    [Fact]
    public void CreateDelegateMakesCdeclTypeThatRunsTheDelegate()
    {
        Func<int, int> twice = x => x * 2;

        MulticastDelegate generated = DelegateGenerator.CreateDelegate( twice );

        Assert.NotEqual( twice.GetType(), generated.GetType() );
        Assert.Equal( CallingConvention.Cdecl,
            generated.GetType().GetCustomAttribute<UnmanagedFunctionPointerAttribute>().CallingConvention );
        // DynamicInvoke boxes 21, the generated Invoke forwards to twice, and 42 comes back boxed.
        Assert.Equal( 42, generated.DynamicInvoke( 21 ) );
    }
}
