// The host example: a short program that does Solid Edge's part only, on the stand-in in stubs/.
// It creates the application with its environments and a document from the file named on the
// command line, creates the add-in by its ProgId and connects it to the application and to each
// environment, activates the document's environment, updates, clicks and asks help for each button
// the add-in made, saves the document, disconnects and prints what happened.
// Usage: HostExample.exe [--hidden] <document file>; --hidden starts the application invisible, as
// the host does when automated, so no message box or dialog comes up.
using Microsoft.VisualBasic;
using Microsoft.Win32;
using SolidEdgeFramework_VALRETIA;
using System;
using System.Linq;
using Environment = SolidEdgeFramework_VALRETIA.Environment;

internal static class Program
{
    [STAThread]
    private static int Main(string[] args)
    {
        string file = args.LastOrDefault(a => a != "--hidden");
        if (file == null)
        {
            Console.WriteLine("Usage: HostExample.exe [--hidden] <document file>");
            return 2;
        }

        var application = new Application { Visible = !args.Contains("--hidden") };
        // The host makes its version key at its first start; the add-in's start page link goes below it.
        Registry.CurrentUser.CreateSubKey(@"Software\Siemens\Solid Edge\Version " + application.Version.Split('.')[0]).Close();
        var document = new SolidEdgeDocument(file);
        application.ActiveDocument = document;
        Console.WriteLine($"Host: Solid Edge stand-in {application.Version}, visible {application.Visible}, document {document.FullName} ({document.Environment})");

        var addin = (ISolidEdgeAddIn)Interaction.CreateObject("VALRETIATools.Addin");
        var addinInstance = new AddIn(application, addin.GetType().GUID.ToString("B"));
        addin.OnConnection(application, SeConnectMode.seConnectAtStartup, addinInstance);
        Console.WriteLine($"Host: add-in connected, ribbon tab \"{addinInstance.Description.Trim()}\", GUI version {addinInstance.GuiVersion}");
        foreach (Environment environment in application.Environments)
        {
            addin.OnConnectToEnvironment(environment.CATID, environment, true);
            Console.WriteLine($"Host: environment {environment.Name} {environment.CATID}: {environment.CommandBars.Buttons.Count} button(s)");
        }

        application.ActivateEnvironment(document.Environment);
        Console.WriteLine($"Host: environment {document.Environment} activated");
        foreach (CommandBarButton button in application.Environments.Item(document.Environment).CommandBars.Buttons)
        {
            int flags = 0, bitmap = 0;
            string text = "", helpUrl = "";
            foreach (ISEAddInEvents sink in addinInstance.EventSinks)
            {
                sink.OnCommandUpdateUI(button.CommandId, ref flags, ref text, ref bitmap);
                Console.WriteLine($"Host: button {button.CommandId} \"{button.Caption.Replace("\n", " / ")}\" style {button.Style}, face {button.Face?.Length ?? 0} bytes, help {button.HelpFile}#{button.HelpContextId}: flags {flags} {text}");
                if ((flags & 1) == 0)
                {
                    sink.OnCommand(button.CommandId);
                    Console.WriteLine($"Host: button {button.CommandId} clicked");
                }

                sink.OnCommandOnLineHelp(0, button.CommandId, ref helpUrl);
                Console.WriteLine($"Host: button {button.CommandId} help URL \"{helpUrl}\"");
            }
        }

        document.Save();
        addin.OnDisconnection(SeDisconnectMode.seDisconnectAtShutdown);
        Console.WriteLine($"Host: add-in disconnected, {addinInstance.EventSinks.Count()} event sink(s) left");
        Console.WriteLine("Host: properties of " + document.FullName);
        foreach (Properties set in document.Properties)
        {
            foreach (Property property in set)
            {
                Console.WriteLine($"  {set.Name}|{property.Name} = {property.Value}");
            }
        }

        return 0;
    }
}
