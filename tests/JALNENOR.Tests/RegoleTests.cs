/*
 * Checks rules that need no database. The reference-range text and the abnormal flag are computed
 * by Utils from observation bounds held in a CDAItems list. The DAL exceptions build their message
 * from the code, its resource text and the parameters passed in.
 */
using valvivex.CDA.Reader;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.DAL.JALNENOR;
using valvivex.Integra.DAL.JALNENOR.Exceptions;
using Xunit;

namespace JALNENOR.Tests
{
    /// <summary>
    /// DAL-7 and the exception messages: rules that need no archive.
    /// </summary>
    public class RegoleTests
    {
        static CDAItems Range(string min, string max)
        {
            var items = new CDAItems();
            // Only bounds that are not null are added, so a null in the inline data means that
            // bound is missing.
            if (min != null) items.Add(new CDAItem(PublicCatalogs.ExaminationFields.LowValueObservationRange, min));
            if (max != null) items.Add(new CDAItem(PublicCatalogs.ExaminationFields.HighValueObservationRange, max));
            return items;
        }

        [Theory]
        [InlineData("3", "5", "3 ÷ 5")]
        [InlineData("3", null, "> 3")]
        [InlineData(null, "5", "< 5")]
        [InlineData(null, null, "")]
        public void DAL7_getRangeString(string min, string max, string atteso)
        {
            // Worked cases: both bounds 3 and 5 give "3 ÷ 5"; only a minimum gives "> 3"; only a
            // maximum gives "< 5"; neither gives an empty string.
            Assert.Equal(atteso, Utils.getRangeString(Range(min, max)));
        }

        [Theory]
        [InlineData("3", "5", "6", "S")]
        [InlineData("3", "5", "2", "S")]
        [InlineData("3", "5", "4", "")]
        [InlineData("x", "5", "-100", "")]
        [InlineData("3", "5", "alto", "")]
        [InlineData("3", "5", "", "")]
        [InlineData(null, null, "6", "")]
        [InlineData("3.5", "5.1", "4.75", "")]
        public void DAL7_getAbnormalFlag(string min, string max, string valore, string atteso)
        {
            // the program's own locale: the HL7 values keep their '.'
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            // it-IT uses a comma as its decimal separator. The last inline case checks that 4.75
            // with dotted bounds 3.5 and 5.1 is still read as inside the range, so it gets no
            // flag.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("it-IT");
            try
            {
                // The flag is "S" only for a numeric value outside both numeric bounds, such as 6
                // or 2 against 3 to 5. A bad bound, a non-numeric or empty value, or no bounds at
                // all gives "".
                Assert.Equal(atteso, Utils.getAbnormalFlag(Range(min, max), valore));
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
            }
        }

        [Fact]
        public void Exception_messages_come_from_the_resources_with_code_and_parameters()
        {
            var dal = new DALException(new System.Exception("x"), DALException.ExceptionCode.ESENZIONI_WRITE_FAILED, "048", "P1");
            Assert.Equal("ESENZIONI_WRITE_FAILED", dal.Code);
            // The two parameters fill the resource text in order: the exemption first, then the
            // patient.
            Assert.Equal("[ESENZIONI_WRITE_FAILED] Impossibile salvare l'esenzione 048 del paziente P1.", dal.Message);
            Assert.Equal("x", dal.InnerException.Message);
            var dfd = new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02040, "048", "P1", "KO");
            Assert.IsAssignableFrom<valvivex.Integra.Exceptions.IntegraException>(dfd);
            // The third parameter is the archive's reply, appended after the colon.
            Assert.Equal("[INTDFDDAL_02040] L'archivio JALNENOR non ha registrato l'esenzione 048 del paziente P1: KO", dfd.Message);
        }
    }
}
