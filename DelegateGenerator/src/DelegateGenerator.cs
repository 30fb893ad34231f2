using System;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.InteropServices;

namespace App.Runtime.InteropServices
{
    /// <summary>
    /// Makes, at run time, a delegate type with the signature of a given delegate, marked with the
    /// Cdecl convention of the native library's exports, so that native code can call it.
    /// </summary>
    public static class DelegateGenerator
    {
        /// <summary>
        /// Returns a delegate of a generated Cdecl type that runs <paramref name="callback"/>.
        /// </summary>
        public static MulticastDelegate CreateDelegate( Delegate callback )
        {
            MethodInfo invoke = callback.GetType().GetMethod( "Invoke" );
            Type[] parameters = invoke.GetParameters().Select( p => p.ParameterType ).ToArray();

            TypeBuilder type = AssemblyBuilder
                .DefineDynamicAssembly( new AssemblyName( "GeneratedDelegate" ), AssemblyBuilderAccess.Run )
                .DefineDynamicModule( "GeneratedDelegate" )
                .DefineType( "Cdecl" + callback.GetType().Name,
                    TypeAttributes.Public | TypeAttributes.Sealed | TypeAttributes.AutoClass,
                    typeof( MulticastDelegate ) );
            type.SetCustomAttribute( new CustomAttributeBuilder(
                typeof( UnmanagedFunctionPointerAttribute ).GetConstructor( new[] { typeof( CallingConvention ) } ),
                new object[] { CallingConvention.Cdecl } ) );

            const MethodImplAttributes runtime = MethodImplAttributes.Runtime | MethodImplAttributes.Managed;
            type.DefineConstructor( MethodAttributes.Public | MethodAttributes.HideBySig | MethodAttributes.RTSpecialName,
                CallingConventions.Standard, new[] { typeof( object ), typeof( IntPtr ) } )
                .SetImplementationFlags( runtime );
            type.DefineMethod( "Invoke", MethodAttributes.Public | MethodAttributes.HideBySig |
                MethodAttributes.NewSlot | MethodAttributes.Virtual, invoke.ReturnType, parameters )
                .SetImplementationFlags( runtime );

            return (MulticastDelegate)Delegate.CreateDelegate( type.CreateType(), callback, invoke );
        }
    }
}
