using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace AbiathRPC.Bindings
{
  [StandardModule]
  public sealed class Reflect
  {
    public static void ForceSetEnumField(object Target, string FieldName, int Data)
    {
      FieldInfo field = Target.GetType().GetField(FieldName, BindingFlags.Instance | BindingFlags.NonPublic);
      field.SetValue(RuntimeHelpers.GetObjectValue(Target), RuntimeHelpers.GetObjectValue(Enum.ToObject(field.FieldType, (object) Data)));
    }

    public static T ForceGetProperty<T>(object Target, string FieldName)
    {
      object[] arguments = (object[]) null;
      return Conversions.ToGenericParameter<T>(Target.GetType().GetProperty(FieldName, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(RuntimeHelpers.GetObjectValue(Target), arguments));
    }

    public static void ForceCallMethod(object Target, string MethodName, object[] Args)
    {
      Target.GetType().GetMethod(MethodName, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(RuntimeHelpers.GetObjectValue(Target), Args);
    }

    public static void ForceClearEventHandler(object Target, Type EventHolderType, string EventName)
    {
      object key = RuntimeHelpers.GetObjectValue(EventHolderType.GetField(EventName, BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy).GetValue(RuntimeHelpers.GetObjectValue(Target)));
      EventHandlerList eventHandlerList = (EventHandlerList) Target.GetType().GetProperty("Events", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(RuntimeHelpers.GetObjectValue(Target), (object[]) null);
      eventHandlerList.RemoveHandler(key, eventHandlerList[key]);
    }
  }
}
