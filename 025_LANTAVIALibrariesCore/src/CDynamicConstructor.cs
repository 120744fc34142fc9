using System;
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Creates objects of a type known at run time by the constructor that fits the arguments.
  /// A CSystemTypeString argument passes null as a value of the type it names; a null
  /// argument fits any reference parameter.
  /// </summary>
  public class CDynamicConstructor
  {
    private const BindingFlags cBinding = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

    public static object Create(Type type, object[] args)
    {
      if (type == null)
        throw new ArgumentNullException("type");
      if (args == null)
        args = new object[0];

      Type[] types = new Type[args.Length];
      object[] values = new object[args.Length];
      for (int i = 0; i < args.Length; i++)
      {
        CSystemTypeString typeString = args[i] as CSystemTypeString;
        if (typeString != null)
        {
          types[i] = typeString.Type;
          if (types[i] == null)
            throw new TypeLoadException(typeString.ToString());
          values[i] = null;
        }
        else
        {
          types[i] = (args[i] != null) ? args[i].GetType() : null;
          values[i] = args[i];
        }
      }

      ConstructorInfo constructor = FindConstructor(type, types);
      if (constructor == null)
        throw new MissingMethodException(type.FullName, ".ctor");
      return constructor.Invoke(values);
    }
    /// <summary>
    /// The first constructor whose parameters take the argument types; a null type (a null
    /// argument) fits any parameter that is not a value type.
    /// </summary>
    private static ConstructorInfo FindConstructor(Type type, Type[] types)
    {
      foreach (ConstructorInfo constructor in type.GetConstructors(cBinding))
      {
        ParameterInfo[] parameters = constructor.GetParameters();
        if (parameters.Length != types.Length)
          continue;
        bool fits = true;
        for (int i = 0; fits && (i < parameters.Length); i++)
        {
          Type parameterType = parameters[i].ParameterType;
          if (types[i] == null)
            fits = !parameterType.IsValueType;
          else
            fits = parameterType.IsAssignableFrom(types[i]);
        }
        if (fits)
          return constructor;
      }
      return null;
    }
    /// <summary>
    /// An array (of the type's element type) of count new objects, each made with the argument size.
    /// </summary>
    public static Array CreateArray(int count, Type type, int size)
    {
      Array array = Array.CreateInstance(type, count);
      for (int i = 0; i < count; i++)
        array.SetValue(Create(type, new object[] { size }), i);
      return array;
    }
  }
}
