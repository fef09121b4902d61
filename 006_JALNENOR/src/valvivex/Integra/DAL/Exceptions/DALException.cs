namespace valvivex.Integra.DAL.Exceptions
{
   using System;
   using valvivex.Integra.Exceptions;

   /// <summary>
   /// Errors of the data access layer; the messages are in ExceptionMessages.resx beside this file.
   /// </summary>
   public class DALException : IntegraException
   {
      /// <summary>
      /// Each member name is the key of its message in ExceptionMessages.resx.
      /// </summary>
      public enum ExceptionCode
      {
         PARAMETER_ERROR,
         PATIENT_READ_FAILED,
         PATIENTSUMMARY_CAPACITAMOTORIA_READ_FAILED,
         ESENZIONI_READ_FAILED,
         ESENZIONI_REMOVE_FAILED,
         ESENZIONI_REMOVE_ALL_FAILED,
         ESENZIONI_WRITE_FAILED,
         ESENZIONI_UPDATE_FAILED,
      };

      public DALException(ExceptionCode code, params string[] paramsDescr)
         : base(code, paramsDescr)
      { }

      public DALException(Exception innerException, ExceptionCode code, params string[] paramsDescr)
         : base(innerException, code, paramsDescr)
      { }
   }
}
