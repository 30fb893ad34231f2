/*
 * Registers a managed callback with the native TestLib library twice, first as a delegate returned
 * by DelegateGenerator.CreateDelegate and then as the original delegate, triggering it ten times
 * each time. Any exception thrown during a run is printed, and execution moves on to the next
 * test.
 */
using System;
using System.Reflection.Emit;
using System.Runtime.InteropServices;

using static System.Runtime.InteropServices.CallingConvention;
using SD=System.Diagnostics;
using App.Runtime.InteropServices;

using fn=System.IntPtr;
using cstr=System.String;
using pcstr=System.IntPtr;

using pi8=System.IntPtr;
using i8=System.SByte;
using u8=System.Byte;
using i16=System.Int16;
using u16=System.UInt16;
using i32=System.Int32;
using u32=System.UInt32;
using i64=System.Int64;
using u64=System.UInt64;
using f32=System.Single;
using f64=System.Double;
using b8=System.Boolean;

namespace DelegateGeneratorDemo
{
    public class DelegateGeneratorDemo
    {
        public delegate void CallbackDelegate(i32 count);

        [DllImport("TestLib.dll", EntryPoint="SetCallback", CallingConvention=Cdecl)]
        public static extern
        void SetCallback(MulticastDelegate callback);

        [DllImport("TestLib.dll", EntryPoint="InvokeCallback", CallingConvention=Cdecl)]
        public static extern
        void InvokeCallback();

        // Keeps the generated delegate alive while native code holds its pointer.
        static MulticastDelegate generatedCallback;

        /// <summary>
        /// The generated delegate is stored in the static field before it is handed to the native
        /// overload, because the assignment expression yields the stored value.
        /// </summary>
        public static void SetCallback(CallbackDelegate callback)
        {
            SetCallback( generatedCallback = DelegateGenerator.CreateDelegate( callback ) );
        }

        [STAThread]
        static void Main(string[] args)
        {
            var callback = new CallbackDelegate( Callback );

            Console.WriteLine("Testing generated delegate...");
            // Because the argument is typed CallbackDelegate, this call binds to the managed
            // overload, since an exact type match beats conversion to MulticastDelegate.
            SetCallback( callback );
            try {
                for( i32 i = 0; i < 10; i++ ) {
                    // An exception escapes the loop, so it skips the remaining invocations.
                    InvokeCallback();
                }
            } catch( Exception ex ) {
                Console.WriteLine( ex );
            }

            Console.WriteLine("Testing direct delegate usage...");
            // The cast selects the extern overload, so the native side receives the original
            // delegate without DelegateGenerator.
            SetCallback( (MulticastDelegate)callback );

            try {
                for( i32 i = 0; i < 10; i++ ) {
                    InvokeCallback();
                }
            } catch( Exception ex ) {
                Console.WriteLine( ex );
            }
        }

        static void Callback( i32 count )
        {
            // The value of count comes from the native caller.
            Console.WriteLine( "Callback invoked for "+count+" time" );
        }
    }
}
