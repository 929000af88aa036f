// Part of the IDE stand-in: gives a plain class the IDE's automation interfaces by forwarding
// each call to its member of the same name; a member it lacks throws NotImplementedException.
using System;
using System.Linq;
using System.Reflection;

namespace Ide
{
    public class Forward : DispatchProxy
    {
        object target;

        public static T Of<T>(object target)
        {
            return (T)Of(typeof(T), target);
        }

        public static object Of(Type type, object target)
        {
            object proxy = typeof(DispatchProxy).GetMethod("Create").MakeGenericMethod(type, typeof(Forward)).Invoke(null, null);
            ((Forward)proxy).target = target;
            return proxy;
        }

        protected override object Invoke(MethodInfo method, object[] args)
        {
            MethodInfo found = target.GetType().GetMethods().FirstOrDefault(m => m.Name == method.Name && m.GetParameters().Length == args.Length);
            if (found == null)
                throw new NotImplementedException(method.DeclaringType.Name + "." + method.Name);
            object result;
            try
            {
                result = found.Invoke(target, args);
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
            Type type = method.ReturnType;
            return result != null && type.IsInterface && !type.IsInstanceOfType(result) ? Of(type, result) : result;
        }
    }
}
