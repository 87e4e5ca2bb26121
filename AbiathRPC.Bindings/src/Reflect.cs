/*
 * Reflection helpers that reach non-public instance members by name: set an enum field from an
 * int, read a property, invoke a method, or remove every handler of a component-style event.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.Reflection;

namespace AbiathRPC.Bindings
{
  [StandardModule]
  public sealed class Reflect
  {
    public static void ForceSetEnumField(object Target, string FieldName, int Data)
    {
      // A misspelled name leaves the lookup null, so the next call throws NullReferenceException.
      FieldInfo field = Target.GetType().GetField(FieldName, BindingFlags.Instance | BindingFlags.NonPublic);
      // Enum.ToObject converts the int to the field's enum type so SetValue accepts it.
      field.SetValue(Target, Enum.ToObject(field.FieldType, Data));
    }

    public static T ForceGetProperty<T>(object Target, string PropertyName)
    {
      return (T) Target.GetType().GetProperty(PropertyName, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Target, null);
    }

    public static void ForceCallMethod(object Target, string MethodName, object[] Args)
    {
      Target.GetType().GetMethod(MethodName, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(Target, Args);
    }

    public static void ForceClearEventHandler(object Target, Type EventHolderType, string EventName)
    {
      // The event key comes from a non-public field on EventHolderType, which may be static; the
      // Target's non-public Events property supplies the EventHandlerList, and removing the
      // combined delegate stored under that key drops all handlers at once.
      object key = EventHolderType.GetField(EventName, BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy).GetValue(Target);
      EventHandlerList eventHandlerList = (EventHandlerList) Target.GetType().GetProperty("Events", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Target, null);
      eventHandlerList.RemoveHandler(key, eventHandlerList[key]);
    }
  }
}
