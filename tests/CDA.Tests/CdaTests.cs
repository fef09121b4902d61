/*
 * Checks the laboratory report reader on the sample Data/referto.xml and edited copies of it.
 * CDALaboratoryReportData wraps reading and reports failures through code and message out
 * arguments, while CDALaboratoryReportReader and Validation throw CDAException. ReadExamination is
 * called repeatedly to walk the examinations in document order. Each edit starts from a fresh
 * Load, so tests never share a modified document.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using valvivex.CDA.Data;
using valvivex.CDA.Reader;
using Xunit;

public class CdaTests
{
    /// <summary>
    /// The sample report is read from the Data folder beside the test assembly.
    /// </summary>
    static readonly string Referto = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "referto.xml");
    /// <summary>
    /// Every element lookup in the HL7 v3 document must carry this namespace or it finds nothing.
    /// </summary>
    static readonly XNamespace V3 = "urn:hl7-org:v3";

    static XDocument Load() { return XDocument.Load(Referto); }

    /// <summary>
    /// Changes only the root of the patient's id, which decides which header field its extension is
    /// reported as.
    /// </summary>
    static XDocument WithPatientRoot(string root)
    {
        var doc = Load();
        doc.Descendants(V3 + "patientRole").Single().Element(V3 + "id").SetAttributeValue("root", root);
        return doc;
    }

    /// <summary>
    /// Dereferences the found item, so tests that expect a key to be absent call GetByKey directly
    /// instead.
    /// </summary>
    static string Value(CDAItems items, string key) { return items.GetByKey(key, null).Value; }

    // CDA-1
    [Fact]
    public void ReadHeader_ReturnsDocumentTimePatientAndPrescription()
    {
        CDAItems header; string code, msg;
        new CDALaboratoryReportData(Referto).ReadHeader(out header, out code, out msg);

        Assert.Null(msg);
        Assert.Equal("LAB.2026.000123", Value(header, PublicCatalogs.DocumentHeaderFields.Document_Id));
        Assert.Equal("20261201093000+0100", Value(header, PublicCatalogs.DocumentHeaderFields.Document_EffectiveTime));
        Assert.Equal("RSSMRA80A01H501U", Value(header, PublicCatalogs.DocumentHeaderFields.Patient_CF));
        Assert.Equal("030A00000012345", Value(header, PublicCatalogs.DocumentHeaderFields.Prescription_Id));
    }

    [Fact]
    public void ReadHeader_PrescriptionFollowsOrderIdRoot_AndPatientRootPicksTheKind()
    {
        CDAItems header; string code, msg;
        // The order id root picks another order id from the file, "SSN0001". The changed patient
        // root files the same extension as Patient_TEAM and leaves Patient_CF out.
        var data = new CDALaboratoryReportData(WithPatientRoot("2.16.840.1.113883.2.9.4.3.3")) { OrderIdRoot = PublicCatalogs.OID.NumeroRicettaSSN };
        data.ReadHeader(out header, out code, out msg);

        Assert.Equal("SSN0001", Value(header, PublicCatalogs.DocumentHeaderFields.Prescription_Id));
        Assert.Equal("RSSMRA80A01H501U", Value(header, PublicCatalogs.DocumentHeaderFields.Patient_TEAM));
        Assert.Null(header.GetByKey(PublicCatalogs.DocumentHeaderFields.Patient_CF));
    }

    // CDA-2
    [Fact]
    public void ReadExamination_WalksSimpleThenComposedWithAnalytes()
    {
        // Each ReadExamination call yields the next examination and returns false after the last.
        // The first is simple, with its own result, unit, range and flag. The second is composed:
        // no result of its own and two analytes. The third call returns false.
        var data = new CDALaboratoryReportData(Referto);
        CDAItems exam; List<CDAItems> analytes; string code, msg;

        Assert.True(data.ReadExamination(out exam, out analytes, out code, out msg));
        Assert.Equal("90.27.1", Value(exam, PublicCatalogs.ExaminationFields.Code));
        Assert.Equal("GLUCOSIO", Value(exam, PublicCatalogs.ExaminationFields.Description));
        Assert.Equal("112", Value(exam, PublicCatalogs.ExaminationFields.Result));
        Assert.Equal("mg/dL", Value(exam, PublicCatalogs.ExaminationFields.UnitOfMeasure));
        Assert.Equal("70", Value(exam, PublicCatalogs.ExaminationFields.LowValueObservationRange));
        Assert.Equal("100", Value(exam, PublicCatalogs.ExaminationFields.HighValueObservationRange));
        Assert.Equal("H", Value(exam, PublicCatalogs.ExaminationFields.AbnormalFlag));
        Assert.Empty(analytes);

        Assert.True(data.ReadExamination(out exam, out analytes, out code, out msg));
        Assert.Equal("90.62.2", Value(exam, PublicCatalogs.ExaminationFields.Code));
        Assert.Null(exam.GetByKey(PublicCatalogs.ExaminationFields.Result));
        Assert.Equal(new[] { "6690-2", "882-1" }, analytes.Select(a => Value(a, PublicCatalogs.ExaminationFields.Code)));
        Assert.Equal("6.2", Value(analytes[0], PublicCatalogs.ExaminationFields.Result));
        Assert.Equal("N", Value(analytes[0], PublicCatalogs.ExaminationFields.AbnormalFlag));
        Assert.Equal("4.0", Value(analytes[0], PublicCatalogs.ExaminationFields.LowValueObservationRange));
        Assert.Equal("A Rh+", Value(analytes[1], PublicCatalogs.ExaminationFields.Result));
        Assert.Equal("A, B, AB, 0", Value(analytes[1], PublicCatalogs.ExaminationFields.ValueObservationRange));
        // A textual reference range fills ValueObservationRange and leaves the low and high values
        // unset.
        Assert.Null(analytes[1].GetByKey(PublicCatalogs.ExaminationFields.LowValueObservationRange));

        Assert.False(data.ReadExamination(out exam, out analytes, out code, out msg));

        // an organizer with a single component is composed too: its one analyte is read
        var single = Load();
        // Removing the last component leaves one analyte. The first ReadExamination call below
        // only skips past the simple examination.
        single.Descendants(V3 + "organizer").Single().Elements(V3 + "component").Last().Remove();
        data = new CDALaboratoryReportData(single);
        data.ReadExamination(out exam, out analytes, out code, out msg);
        Assert.True(data.ReadExamination(out exam, out analytes, out code, out msg));
        Assert.Null(msg);
        Assert.Equal("90.62.2", Value(exam, PublicCatalogs.ExaminationFields.Code));
        Assert.Equal(new[] { "6690-2" }, analytes.Select(a => Value(a, PublicCatalogs.ExaminationFields.Code)));
    }

    /// <summary>
    /// Each pattern may hold '*' in any position. A pattern matching the translation's codeSystem
    /// reports the translated code and name, while one matching the code's own system reports the
    /// original.
    /// </summary>
    [Theory]
    [InlineData("2.16.*.6.1", "2345-7", "Glucose")]                 // the translation's system, wildcard inside
    [InlineData("*.2.30.6.11", "90.27.1", "GLUCOSIO")]              // the code's own system, wildcard at the start
    public void ExaminationCodeSystems_SelectCodeOrTranslation(string codeSystem, string expectedCode, string expectedDescription)
    {
        var data = new CDALaboratoryReportData(Referto) { CodesSystemExamination = new List<string> { codeSystem } };
        CDAItems exam; List<CDAItems> analytes; string code, msg;

        data.ReadExamination(out exam, out analytes, out code, out msg);

        Assert.Equal(expectedCode, Value(exam, PublicCatalogs.ExaminationFields.Code));
        Assert.Equal(expectedDescription, Value(exam, PublicCatalogs.ExaminationFields.Description));
    }

    [Fact]
    public void ExaminationWithNoAcceptedCodeSystem_FailsWithErrc0009()
    {
        // No pattern matches, yet the call still returns true, since an examination was found. Its
        // error comes back as ERRC0009, quoting the pattern, with an empty item set.
        var data = new CDALaboratoryReportData(Referto) { CodesSystemExamination = new List<string> { "1.2.3.*" } };
        CDAItems exam; List<CDAItems> analytes; string code, msg;

        Assert.True(data.ReadExamination(out exam, out analytes, out code, out msg));
        Assert.Equal("ERRC0009", code);
        Assert.Contains("'1.2.3.*'", msg);
        Assert.True(exam.IsEmpty());
    }

    [Fact]
    public void AnalyteWithNoAcceptedCodeSystem_EmptiesTheComposedExamination()
    {
        // Analytes must use the examination's own code system, which they don't. The second,
        // composed examination therefore comes back empty with ERRC0010 and no analytes.
        var data = new CDALaboratoryReportData(Referto) { CodesSystemAnalytes = new List<string> { "2.16.840.1.113883.2.9.2.30.6.11" } };
        CDAItems exam; List<CDAItems> analytes; string code, msg;

        data.ReadExamination(out exam, out analytes, out code, out msg);
        Assert.True(data.ReadExamination(out exam, out analytes, out code, out msg));

        Assert.Equal("ERRC0010", code);
        Assert.True(exam.IsEmpty());
        Assert.Empty(analytes);
    }

    // CDA-3
    [Fact]
    public void ValidateCDA_AcceptsTheReport()
    {
        // Passes as long as nothing is thrown.
        Validation.ValidateCDA(Load());
    }

    [Fact]
    public void ValidateCDA_RefusesAReportWithAnEmptyFiscalCode()
    {
        var doc = Load();
        doc.Descendants(V3 + "patientRole").Single().Element(V3 + "id").SetAttributeValue("extension", "");
        // Validation errors carry ERRC0002, with the message "Formato CDA non valido " followed by
        // the detail.
        var ex = Assert.Throws<CDAException>(() => Validation.ValidateCDA(doc));
        Assert.Equal("ERRC0002", ex.Code);
        Assert.Equal("Formato CDA non valido Il documento non contiene il codice fiscale del paziente", ex.Message);
    }

    [Fact]
    public void ValidateCDA_RefusesAnotherRealmAndAnExamOutsideTheCodeSystems()
    {
        var doc = Load();
        // A realm other than the expected one is reported in FullMessage, with its code ERRC0004
        // in brackets and the rejected value.
        doc.Root.Element(V3 + "realmCode").SetAttributeValue("code", "FR");
        var realm = Assert.Throws<CDAException>(() => Validation.ValidateCDA(doc));
        Assert.Contains("[ERRC0004]", realm.FullMessage);
        Assert.Contains("FR", realm.FullMessage);

        // With only "9.9.9" accepted for examinations, the body check fails. The inner ERRC0009
        // appears inside the message of an ERRC0002 exception.
        var body = Assert.Throws<CDAException>(() => Validation.ValidateCDA(Load(), new List<string> { "9.9.9" }, PublicCatalogs.DefaultCodeSystems.Analita));
        Assert.Equal("ERRC0002", body.Code);
        Assert.Contains("[ERRC0009]", body.Message);
    }

    [Fact]
    public void Reader_ChecksTheDocumentType()
    {
        var doc = Load();
        // The reader's constructor checks the document type code and throws ERRC0006 with the
        // rejected value appended.
        doc.Root.Element(V3 + "code").SetAttributeValue("code", "34133-9");
        var ex = Assert.Throws<CDAException>(() => new CDALaboratoryReportReader(doc));
        Assert.Equal("ERRC0006", ex.Code);
        Assert.Equal("Tipologia di documento non valida (attributo code) 34133-9", ex.Message);
    }

    // CDA-4
    [Fact]
    public void GetPatientFiscalCode_ReadsTheCfAndThrowsWithoutIt()
    {
        Assert.Equal("RSSMRA80A01H501U", new CDALaboratoryReportReader(Referto).GetPatientFiscalCode());
        // With a patient id root other than the fiscal code's, there is no fiscal code to return,
        // so the call throws.
        Assert.Throws<CDAException>(() => new CDALaboratoryReportReader(WithPatientRoot("2.16.840.1.113883.2.9.4.3.3")).GetPatientFiscalCode());
    }

    // CDA-5
    [Theory]
    [InlineData("20261201093000+0100", "2026-12-01 09:30:00")]   // Rome in winter is +0100
    [InlineData("20260701093000+0000", "2026-07-01 11:30:00")]   // UTC into Rome's summer time
    [InlineData("20260701093000-0300", "2026-07-01 14:30:00")]
    [InlineData("20261201093000", "2026-12-01 09:30:00")]
    [InlineData("20261201", "2026-12-01 00:00:00")]
    public void TryToLocalDateTime_ConvertsHl7TimestampsToLocalTime(string hl7, string expected)
    {
        DateTime local;
        Assert.True(hl7.TryToLocalDateTime(out local));
        Assert.Equal(expected, local.ToString("yyyy-MM-dd HH:mm:ss"));
    }

    [Theory]
    [InlineData("2026120109")]
    [InlineData("20261301")]
    [InlineData("18991201")]
    [InlineData("20260431")]    // the pattern takes day 31, April has 30
    public void TryToLocalDateTime_RefusesMalformedTimestamps(string hl7)
    {
        DateTime local;
        Assert.False(hl7.TryToLocalDateTime(out local));
        Assert.Equal(DateTime.MinValue, local);
    }

    // CDA-6
    [Fact]
    public void Wrapper_ReturnsCodeAndMessageInsteadOfThrowing()
    {
        CDAItems header; string code, msg;
        // A missing file does not throw: the wrapper returns ERRC0001 "File non trovato" and an
        // empty header.
        new CDALaboratoryReportData(Path.Combine(Path.GetTempPath(), "missing-cda.xml")).ReadHeader(out header, out code, out msg);
        Assert.Equal("ERRC0001", code);
        Assert.Equal("File non trovato", msg);
        Assert.True(header.IsEmpty());

        var doc = Load();
        // Changing only the code system of the document type code gives ERRC0007, distinct from
        // the ERRC0006 of a wrong code.
        doc.Root.Element(V3 + "code").SetAttributeValue("codeSystem", "2.16.840.1.113883.6.96");
        new CDALaboratoryReportData(doc).ReadHeader(out header, out code, out msg);
        Assert.Equal("ERRC0007", code);
    }

    [Fact]
    public void CDAItems_AddKeepsTheNewestValuePerKey()
    {
        // The initializer calls Add twice with the same key, and the second value replaces the
        // first. Lookup with " code " still finds it, so keys are compared without surrounding
        // spaces.
        var items = new CDAItems { new CDAItem("code", " A "), new CDAItem("code", "B") };
        Assert.Single(items);
        Assert.Equal("B", items.GetByKey(" code ").Value);
    }
}
