// Example: a converter written against the conversion framework (IConverter) and run through a
// ConversionContext on a local file, without a server.   Usage: ConverterExample <file> [<folder>]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Aras.ConversionFramework.Converter;

/// <summary>The task: the local file to convert.</summary>
class LocalTask : IConversionTask
{
    public string FileID { get; set; }
    public string UserData { get; set; }
}

/// <summary>Writes the task's file with numbered lines into the context's folder.</summary>
class LineNumberConverter : IConverter
{
    public IList<FileConversionResult> Convert(ConversionContext context)
    {
        string source = context.ConversionTask.FileID;
        string target = Path.Combine(context.ConversionTempFolder, Path.GetFileName(source) + ".numbered.txt");
        File.WriteAllLines(target, File.ReadLines(source).Select((line, i) => (i + 1) + ": " + line));
        return new List<FileConversionResult> { new FileConversionResult(target, "numbered") };
    }

    public void Dispose()
    {
    }
}

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0 || !File.Exists(args[0]))
        {
            Console.Error.WriteLine(args.Length == 0 ? "Usage: ConverterExample <file> [<folder>]" : "no such file: " + args[0]);
            return 2;
        }
        var context = new ConversionContext(null, new LocalTask { FileID = args[0] }, args.Length > 1 ? args[1] : Path.GetTempPath());
        using (IConverter converter = new LineNumberConverter())
            foreach (FileConversionResult result in converter.Convert(context))
                Console.WriteLine(result.Kind + ": " + result.FileID);
        return 0;
    }
}
