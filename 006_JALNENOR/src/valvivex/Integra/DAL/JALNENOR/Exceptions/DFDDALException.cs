namespace valvivex.Integra.DAL.JALNENOR.Exceptions
{
   using valvivex.Integra.Exceptions;

   /// <summary>
   /// Errors of the JALNENOR archive; the messages are in ExceptionMessages.resx beside this file.
   /// </summary>
   public class DFDDALException : IntegraException
   {
      public enum ExceptionCode
      {
         INTDFDDAL_02000,
         INTDFDDAL_02040,
      };

      public DFDDALException(ExceptionCode code, params string[] paramsDescr)
         : base(code, paramsDescr)
      { }
   }
}
