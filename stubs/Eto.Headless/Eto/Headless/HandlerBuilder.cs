// Headless Eto platform: makes, at run time, one handler class per Eto handler interface; each
// member of the interface calls HeadlessHandler.Dispatch with the member's number and arguments.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;

namespace Eto.Headless
{
  static class HandlerBuilder
  {
    static readonly object s_lock = new object();
    static readonly List<MethodInfo> s_methods = new List<MethodInfo>();
    static readonly Dictionary<Type, Type> s_types = new Dictionary<Type, Type>();
    static ModuleBuilder s_module;

    public static MethodInfo Method(int index)
    {
      lock (s_lock) return s_methods[index];
    }

    /// <summary>The handler class for an interface, made on first use.</summary>
    public static Type TypeFor(Type handlerInterface)
    {
      lock (s_lock)
      {
        Type type;
        if (s_types.TryGetValue(handlerInterface, out type)) return type;
        if (s_module == null)
        {
          var assembly = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("Eto.Headless.Handlers"), AssemblyBuilderAccess.Run);
          s_module = assembly.DefineDynamicModule("Eto.Headless.Handlers");
        }
        var builder = s_module.DefineType("Headless." + handlerInterface.FullName.Replace('+', '.'),
          TypeAttributes.Public | TypeAttributes.Class | TypeAttributes.Sealed, typeof(HeadlessHandler));
        var interfaces = new[] { handlerInterface }.Concat(handlerInterface.GetInterfaces()).Distinct().ToList();
        foreach (var iface in interfaces)
        {
          builder.AddInterfaceImplementation(iface);
          foreach (var method in iface.GetMethods()) Implement(builder, method);
        }
        builder.DefineDefaultConstructor(MethodAttributes.Public);
        type = builder.CreateType();
        s_types[handlerInterface] = type;
        return type;
      }
    }

    static void Implement(TypeBuilder builder, MethodInfo method)
    {
      int index = s_methods.Count;
      s_methods.Add(method);
      var parameters = method.GetParameters();
      var impl = builder.DefineMethod(method.DeclaringType.FullName + "." + method.Name + "#" + index,
        MethodAttributes.Private | MethodAttributes.Virtual | MethodAttributes.Final | MethodAttributes.HideBySig | MethodAttributes.NewSlot,
        method.ReturnType, parameters.Select(p => p.ParameterType).ToArray());
      var il = impl.GetILGenerator();
      var args = il.DeclareLocal(typeof(object[]));
      il.Emit(OpCodes.Ldc_I4, parameters.Length);
      il.Emit(OpCodes.Newarr, typeof(object));
      il.Emit(OpCodes.Stloc, args);
      for (int i = 0; i < parameters.Length; i++)
      {
        var type = parameters[i].ParameterType;
        if (type.IsByRef) continue;
        il.Emit(OpCodes.Ldloc, args);
        il.Emit(OpCodes.Ldc_I4, i);
        il.Emit(OpCodes.Ldarg, i + 1);
        if (type.IsValueType) il.Emit(OpCodes.Box, type);
        il.Emit(OpCodes.Stelem_Ref);
      }
      il.Emit(OpCodes.Ldarg_0);
      il.Emit(OpCodes.Ldc_I4, index);
      il.Emit(OpCodes.Ldloc, args);
      il.Emit(OpCodes.Call, typeof(HeadlessHandler).GetMethod("Dispatch", BindingFlags.Instance | BindingFlags.NonPublic));
      // out and ref arguments get back what Dispatch left in their slots
      for (int i = 0; i < parameters.Length; i++)
      {
        var type = parameters[i].ParameterType;
        if (!type.IsByRef) continue;
        var element = type.GetElementType();
        il.Emit(OpCodes.Ldarg, i + 1);
        il.Emit(OpCodes.Ldloc, args);
        il.Emit(OpCodes.Ldc_I4, i);
        il.Emit(OpCodes.Ldelem_Ref);
        il.Emit(OpCodes.Unbox_Any, element);
        il.Emit(OpCodes.Stobj, element);
      }
      if (method.ReturnType == typeof(void)) il.Emit(OpCodes.Pop);
      else il.Emit(OpCodes.Unbox_Any, method.ReturnType);
      il.Emit(OpCodes.Ret);
      builder.DefineMethodOverride(impl, method);
    }
  }
}
