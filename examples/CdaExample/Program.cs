// Example for the CDA library: reads the lab report named on the command line through 003's
// wrapper and prints the header items, then each examination with its analytes.
using System;
using System.Collections.Generic;
using valvivex.CDA.Data;
using valvivex.CDA.Reader;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1) { Console.Error.WriteLine("uso: CdaExample <referto CDA>"); return 2; }
        var data = new CDALaboratoryReportData(args[0]);
        CDAItems header, exam; List<CDAItems> analytes; string code, msg;

        data.ReadHeader(out header, out code, out msg);
        if (msg != null) { Console.Error.WriteLine("Testata: [{0}] {1}", code, msg); return 1; }
        Console.WriteLine("Testata");
        Print("  ", header);

        int n = 0;
        while (data.ReadExamination(out exam, out analytes, out code, out msg))
        {
            Console.WriteLine("Esame {0}", ++n);
            if (msg != null) { Console.WriteLine("  errore [{0}] {1}", code, msg); continue; }
            Print("  ", exam);
            foreach (var analyte in analytes) { Console.WriteLine("  Analita"); Print("    ", analyte); }
        }
        return 0;
    }

    static void Print(string indent, CDAItems items)
    {
        foreach (var item in items) Console.WriteLine("{0}{1} = {2}", indent, item.Key, item.Value);
    }
}
