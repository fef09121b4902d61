/*
 * Defines exceptions identified by enum codes whose message text comes from resource files. An
 * ExternalException turns its code into text by looking the enum member's name up in a
 * ResourceManager built from the enum type's namespace and assembly. That ResourceManager is
 * cached per enum type, and the text is always read for the it-IT culture. The text and any
 * parameter strings are then handed to the BaseException constructor. BaseException puts the
 * bracketed code in front of Message, and the KnownType attributes let data-contract serializers
 * accept the subclasses.
 */
namespace valvivex.Integra.Connector.Exceptions
{
   using System;
   using System.Collections.Generic;
   using System.Resources;
   using System.Reflection;
   using System.Runtime.Serialization;

   [DataContract]
   [KnownType(typeof(ExternalException))]
   [KnownType(typeof(InternalException))]
   public abstract partial class BaseException : Exception
   {
      /// <summary>
      /// Backs both the Code property and the bracketed prefix of Message.
      /// </summary>
      private string _code;

      /// <summary>
      /// Passes null as the inner exception, so this overload serves callers that have no
      /// underlying cause.
      /// </summary>
      public BaseException(Enum code, String description, params string[] paramsDescription)
         : this(null, code, description, paramsDescription)
      { }

      /// <summary>
      /// Deserialization constructor: it restores only the state saved by Exception, and nothing
      /// here reads _code back from info.
      /// </summary>
      protected BaseException(SerializationInfo info, StreamingContext context)
         : base(info, context)
      { }

      [DataMember]
      public string Code
      {
         get { return _code; }
      }

      [DataMember]
      public override string Message
      {
         get
         {
            // Example: code "INTBASE_00010" and base message "x" give "[INTBASE_00010] x"; a null
            // code gives "[] x", because string.Format writes null as empty.
            return string.Format("[{0}] {1}", _code, base.Message);
         }
      }
   }

   [KnownType(typeof(IntegraException))]
   public class ExternalException : BaseException
   {
      /// <summary>
      /// Joined to the enum's namespace to form the resource base name.
      /// </summary>
      private static readonly string ExternalExceptionResourceName = "ExceptionMessages";
      /// <summary>
      /// Static cache shared by all instances and keyed by enum type, so each enum's
      /// ResourceManager is built only once.
      /// </summary>
      private static IDictionary<Type, ResourceManager> _cacheResources = new Dictionary<Type, ResourceManager>();

      public ExternalException(Enum code, params string[] paramsDescription)
         : this(null, code, paramsDescription)
      { }

      /// <summary>
      /// DecodeException runs before the base constructor, turning the code into its resource text;
      /// a null code throws at code.GetType().
      /// </summary>
      public ExternalException(Exception innerException, Enum code, params string[] paramsDescription)
         : base(innerException, code, DecodeException(code), paramsDescription)
      { }

      protected ExternalException(SerializationInfo info, StreamingContext context)
         : base(info, context)
      { }

      private static string DecodeException(Enum code)
      {
         // The key is the enum member name, e.g. "INTBASE_00010", and GetString returns null when
         // no entry has that name.
         return GetResource(code.GetType()).GetString(code.ToString(), System.Globalization.CultureInfo.GetCultureInfo("it-IT"));
      }

      private static ResourceManager GetResource(Type type)
      {
         ResourceManager rm = null;
         // On a miss TryGetValue leaves rm null, which leads to creation and insertion.
         _cacheResources.TryGetValue(type, out rm);
         if (rm == null)
         {
            rm = CreateResourceManager(type);
            _cacheResources.Add(type, rm);
         }
         return rm;
      }

      private static ResourceManager CreateResourceManager(Type type)
      {
         Assembly a = Assembly.GetAssembly(type);
         // The base name is the enum's namespace plus "ExceptionMessages"; for the nested
         // IntegraException.ExceptionCode this gives
         // "valvivex.Integra.Connector.Exceptions.ExceptionMessages".
         return new ResourceManager(string.Format("{0}.{1}", type.Namespace, ExternalExceptionResourceName), a);
      }
   }

   public class IntegraException : ExternalException
   {
      /// <summary>
      /// Enumeration that defines the exceptions codes, when you add a new code you
      /// have to put also the corresponding message into THE ExceptionMessages.resx
      /// file, otherwise an unpredictable error will be occurr
      /// </summary>
      public enum ExceptionCode
      {
         #region Codici di errore base (viene ripetuto il codice di errore per un contesto)
         INTBASE_00000,
         INTBASE_00001,
         INTBASE_00010,
         INTBASE_00015,
         INTBASE_00020,
         INTBASE_00025,
         INTBASE_00030,
         INTBASE_00035,
         INTBASE_00040,
         INTBASE_00045,
         INTBASE_00050,
         INTBASE_00055,
         INTBASE_00060,
         INTBASE_00062,
         INTBASE_00065,
         INTBASE_00070,
         INTBASE_00075,
         INTBASE_00080,
         INTBASE_CONFIGERROR_00080,
         INTBASE_CONFIGERROR_00081,
         #endregion

         #region Codici di errore INPS
         INTBASE_INPS_00001,
         #endregion
      };

      protected IntegraException(SerializationInfo info, StreamingContext context)
         : base(info, context)
      { }

      /// <summary>
      /// Accepts any Enum, not only ExceptionCode; the resource file is chosen from the passed
      /// enum's namespace.
      /// </summary>
      public IntegraException(Enum code, params string[] paramsDescr)
         : base(code, paramsDescr)
      { }

      public IntegraException(Exception innerException, Enum code, params string[] paramsDescr)
         : base(innerException, code, paramsDescr)
      { }
   }
}
