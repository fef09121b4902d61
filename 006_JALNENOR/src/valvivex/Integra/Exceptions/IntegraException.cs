namespace valvivex.Integra.Exceptions
{
   using System;
   using System.Collections.Generic;
   using System.Globalization;
   using System.Reflection;
   using System.Resources;

   /// <summary>
   /// Base of the Integra exceptions: the message is read from the resources "ExceptionMessages"
   /// of the code's namespace, in it-IT, with the enum member name as key, and formatted with the
   /// parameters ({0}, {1}, ...). The code is shown in square brackets ahead of the message.
   /// </summary>
   public class IntegraException : Exception
   {
      private static readonly string ExceptionResourceName = "ExceptionMessages";
      private static IDictionary<Type, ResourceManager> _cacheResources = new Dictionary<Type, ResourceManager>();
      private string _code;

      public IntegraException(Enum code, params string[] paramsDescr)
         : this(null, code, paramsDescr)
      { }

      public IntegraException(Exception innerException, Enum code, params string[] paramsDescr)
         : base(Format(DecodeException(code), paramsDescr), innerException)
      {
         _code = code.ToString();
      }

      public string Code
      {
         get { return _code; }
      }

      public override string Message
      {
         get { return string.Format("[{0}] {1}", _code, base.Message); }
      }

      private static string Format(string description, string[] paramsDescr)
      {
         return paramsDescr != null && paramsDescr.Length > 0 && description != null ? string.Format(description, paramsDescr) : description;
      }

      private static string DecodeException(Enum code)
      {
         return GetResource(code.GetType()).GetString(code.ToString(), CultureInfo.GetCultureInfo("it-IT"));
      }

      private static ResourceManager GetResource(Type type)
      {
         ResourceManager rm;
         if (!_cacheResources.TryGetValue(type, out rm))
         {
            rm = new ResourceManager(string.Format("{0}.{1}", type.Namespace, ExceptionResourceName), Assembly.GetAssembly(type));
            _cacheResources.Add(type, rm);
         }
         return rm;
      }
   }
}
