/*
 * Lets the tests call, read, write and construct the program's non-public members; every lookup
 * searches instance and static, public and non-public members together.
 */
using System;
using System.Linq;
using System.Reflection;

namespace RalvoRioTests
{
    /// <summary>Reaches the program's private and internal members, as the program itself calls them.</summary>
    internal static class Reflect
    {
        private const BindingFlags All = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        public static object Call(object target, string name, params object[] args)
        {
            Type type = target as Type ?? target.GetType();
            // Picks the method by name, parameter count and argument fit; a null argument fits
            // only a reference-type parameter, and Single throws when no overload or more than one
            // matches.
            MethodInfo method = type.GetMethods(All).Single(m => m.Name == name && m.GetParameters().Length == args.Length
                && m.GetParameters().Zip(args, (p, a) => a == null ? !p.ParameterType.IsValueType : p.ParameterType.IsInstanceOfType(a)).All(ok => ok));
            try
            {
                return method.Invoke(target is Type ? null : target, args);
            }
            catch (TargetInvocationException e)
            {
                // Rethrows the program's own exception in place of the reflection wrapper, so
                // tests see its real type.
                throw e.InnerException;
            }
        }

        public static void Set(object target, string field, object value)
        {
            target.GetType().GetField(field, All).SetValue(target, value);
        }

        public static object Get(object target, string field)
        {
            return target.GetType().GetField(field, All).GetValue(target);
        }

        public static object New(string typeName, params object[] args)
        {
            // Throws if the type is absent from Form1's assembly.
            Type type = typeof(RalvoRio.Form1).Assembly.GetType(typeName, true);
            return Activator.CreateInstance(type, All, null, args, null);
        }
    }
}
