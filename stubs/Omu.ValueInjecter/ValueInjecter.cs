// Stands in for Omu.ValueInjecter 2: InjectFrom (copy the properties of one object onto another),
// LoopValueInjection (same name, matching type) and FlatLoopValueInjection (also unflattened
// sources: target "LocationName" from source.Location.Name). Only the members the project calls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Omu.ValueInjecter
{
    public interface IValueInjection
    {
        object Map(object source, object target);
    }

    public static class StaticValueInjecter
    {
        /// <summary>Copies same-named properties of matching type from each source, in order.</summary>
        public static object InjectFrom(this object target, params object[] source)
        {
            return target.InjectFrom<LoopValueInjection>(source);
        }

        public static object InjectFrom<T>(this object target, params object[] source) where T : IValueInjection, new()
        {
            foreach (var s in source) new T().Map(s, target);
            return target;
        }

        internal static IEnumerable<PropertyInfo> Props(Type type)
        {
            return type.GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.GetIndexParameters().Length == 0);
        }
    }

    /// <summary>For each readable source property, sets the target property of the same name when TypesMatch.</summary>
    public class LoopValueInjection : IValueInjection
    {
        public object Map(object source, object target)
        {
            var targetProps = StaticValueInjecter.Props(target.GetType()).ToList();
            foreach (var s in StaticValueInjecter.Props(source.GetType()).Where(p => p.CanRead))
            {
                var t = targetProps.FirstOrDefault(p => p.Name == s.Name && p.CanWrite);
                if (t == null || !TypesMatch(s.PropertyType, t.PropertyType)) continue;
                t.SetValue(target, SetValue(s.GetValue(source, null)), null);
            }
            return target;
        }

        protected virtual bool TypesMatch(Type sourceType, Type targetType) { return sourceType == targetType; }

        protected virtual object SetValue(object sourcePropertyValue) { return sourcePropertyValue; }
    }

    /// <summary>
    /// For each writable target property, takes the first source property whose path of names
    /// spells the target's name (Location + Name for LocationName) and whose type is the target's. A path
    /// through a null value is skipped.
    /// </summary>
    public class FlatLoopValueInjection : IValueInjection
    {
        public object Map(object source, object target)
        {
            foreach (var t in StaticValueInjecter.Props(target.GetType()).Where(p => p.CanWrite))
            {
                var endpoint = Flat(t.Name, source, type => type == t.PropertyType).FirstOrDefault();
                if (endpoint == null) continue;
                t.SetValue(target, endpoint.Item2.GetValue(endpoint.Item1, null), null);
            }
            return target;
        }

        private static IEnumerable<Tuple<object, PropertyInfo>> Flat(string name, object source, Func<Type, bool> match)
        {
            foreach (var p in StaticValueInjecter.Props(source.GetType()).Where(p => p.CanRead))
            {
                if (p.Name == name)
                {
                    if (match(p.PropertyType)) yield return Tuple.Create(source, p);
                }
                else if (name.StartsWith(p.Name, StringComparison.Ordinal))
                {
                    var inner = p.GetValue(source, null);
                    if (inner == null) continue;
                    foreach (var e in Flat(name.Substring(p.Name.Length), inner, match)) yield return e;
                }
            }
        }
    }
}
