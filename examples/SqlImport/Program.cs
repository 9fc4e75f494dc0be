/*
 * Imports a file of HL7 messages: the API key is checked first, then an analyzer obtained from it
 * loads the file and imports each message, printing one line per result.
 */
using System;
using UltraPortMySQLObjects;

// Usage: mono SqlImport.exe <API key file or key text> <file of HL7 messages>
class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2) { Console.WriteLine("usage: SqlImport <API key file or text> <HL7 file>"); return 2; }
        var key = new SQLSchemaAPIKey(args[0]);
        if (!key.IsRunnable) { Console.WriteLine("The API key was refused: " + key.LastError); return 1; }
        var messages = key.NewHL7StringAnalyzer();
        if (!messages.LoadFromFile(args[1])) { Console.WriteLine(messages.LastError); return 1; }
        foreach (var result in messages.ImportMessages())
            Console.WriteLine(result.OperationWasSuccessful ? "imported " + result.MessageID : "failed: " + result.LastError);
        // Exit code 0 is returned even when single messages failed; only missing arguments (2), a
        // refused key (1) or a failed load (1) give other codes.
        return 0;
    }
}
