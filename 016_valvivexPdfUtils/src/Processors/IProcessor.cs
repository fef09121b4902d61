/*
 * Fluent steps of one conversion: Initialize starts a run, Execute converts the source, and the
 * returned object offers Clear before Result is read.
 */
namespace valvivex.Pdf.Utils.Processors
{
    public interface IProcessor
    {
        IProcessorInstance Initialize();
    }

    public interface IProcessorInstance
    {
        IProcessorClear Execute(byte[] source);

        byte[] Result { get; set; }
    }

    public interface IProcessorClear : IProcessorInstance
    {
        IProcessorClear Clear();
    }
}
