/*
 * Exception types of the Connector. BaseException builds the message and keeps the enum member
 * name as the code, and InternalException and ConnectorException pass their code and parameters up
 * to it. With no parameters, or with a null description, the description is used as it is, so any
 * braces in it are left alone.
 */
namespace valvivex.Integra.Connector.Exceptions
{
   using System;

   public abstract partial class BaseException
   {
      /// <summary>
      /// The description is formatted with the parameters ({0}, {1}, ...) and the enum member name
      /// becomes Code.
      /// </summary>
      public BaseException(Exception innerException, Enum code, String description, params string[] paramsDescription)
         : base(paramsDescription != null && paramsDescription.Length > 0 && description != null ? string.Format(description, paramsDescription) : description, innerException)
      {
         // The code is the member name: ConnectorException.ExceptionCode.INTCONNECTOR_02000 gives
         // "INTCONNECTOR_02000". A null code throws here.
         _code = code.ToString();
      }
   }

   public class InternalException : BaseException
   {
      public InternalException(Enum code, String description, params string[] paramsDescription)
         : base(code, description, paramsDescription)
      { }
   }

   public class ConnectorException : ExternalException
   {
      public enum ExceptionCode
      {
         INTCONNECTOR_02000,
      };

      public ConnectorException(Exception innerException, Enum code, params string[] paramsDescr)
         : base(innerException, code, paramsDescr)
      { }
   }
}
