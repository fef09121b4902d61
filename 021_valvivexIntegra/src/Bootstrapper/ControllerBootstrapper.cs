/*
 * Finds controller actions by reflection over every assembly already loaded in the AppDomain.
 * FindActions maps "Name/Method" keys to the public instance methods of concrete Controller
 * subclasses. FindTriggers narrows that map to the methods that carry TriggerAttribute, paired
 * with their period in seconds. Each call scans again, so assemblies loaded later show up only in
 * later calls.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using valvivex.Integra.Controllers;
using valvivex.Integra.Triggers;

namespace valvivex.Integra.Bootstrapper
{
    /// <summary>
    /// Raccoglie dai controller degli assembly caricati le azioni ("Nome/Metodo") e quelle schedulate.
    /// </summary>
    public static class ControllerBootstrapper
    {
        public static Dictionary<string, MethodInfo> FindActions()
        {
            var actions = new Dictionary<string, MethodInfo>();
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try
                {
                    types = assembly.GetTypes();
                }
                catch (ReflectionTypeLoadException ex)
                {
                    // An assembly that loads only in part still gives the types that did load; the
                    // failed slots are null and the check below skips them.
                    types = ex.Types;
                }

                foreach (var type in types)
                {
                    if (type == null || type.IsAbstract || !typeof(Controller).IsAssignableFrom(type) || !type.Name.EndsWith("Controller"))
                    {
                        continue;
                    }

                    // For a class OrdersController the prefix is "Orders", so its method Run gets
                    // the key "Orders/Run".
                    var name = type.Name.Substring(0, type.Name.Length - "Controller".Length);
                    // DeclaredOnly leaves out inherited methods, those of object included.
                    // Overloads share one key, and the last one enumerated replaces the others.
                    foreach (var method in type.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                    {
                        actions[name + "/" + method.Name] = method;
                    }
                }
            }
            return actions;
        }

        public static Dictionary<string, int> FindTriggers()
        {
            var triggers = new Dictionary<string, int>();
            foreach (var action in FindActions())
            {
                var trigger = (TriggerAttribute)Attribute.GetCustomAttribute(action.Value, typeof(TriggerAttribute));
                if (trigger != null)
                {
                    // Add cannot meet a duplicate key here, because the keys come from the
                    // dictionary that FindActions returns.
                    triggers.Add(action.Key, trigger.Seconds);
                }
            }
            return triggers;
        }
    }
}
