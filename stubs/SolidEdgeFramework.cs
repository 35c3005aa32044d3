// Stand-in for the Solid Edge host library (a CAD system, not rebuilt here): only the members that
// the add-in, PropPublisher and the host example call. A document is a plain text file: a line
// "Environment=<name>", then "[<property set>]" sections of "<name>=<value>" lines.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace SolidEdgeFramework_VALRETIA
{
    public enum SeConnectMode { seConnectAtStartup = 0, seConnectByUser = 1, seConnectExternally = 2 }
    public enum SeDisconnectMode { seDisconnectAtShutdown = 0, seDisconnectByUser = 1, seDisconnectExternally = 2 }
    public enum SeControlType { seControlTypeButton = 1 }
    public enum SeButtonStyle { seButtonAutomatic = 0, seButtonIconAndCaption = 1, seButtonIconAndCaptionBelow = 2 }

    /// <summary>The environments' category ids of this stand-in.</summary>
    public static class CATID
    {
        public const string Application = "{01140934-8DBB-4FA0-947A-4AC9933D88F9}";
        public const string Part = "{E6D4FD96-E0C1-4F1D-93A2-625BA255A82A}";
        public const string SheetMetal = "{F9848E86-5405-4C04-9CA4-5103BC9A0562}";
        public const string Assembly = "{E5A49D83-E9DD-46F5-8AE8-CCC4D4266E59}";
        public const string Draft = "{771AE6E7-FEB8-4C17-BB2B-6062FFEB70B4}";
    }

    [ProgId("SolidEdge.Application"), ComVisible(true)]
    public class Application
    {
        /// <summary>
        /// A fixed, settable version, unlike Solid Edge, which reports the version of the running
        /// application.
        /// </summary>
        public string Version { get; set; } = "224.00.00.104";
        public bool Visible { get; set; } = true;
        public object ApplicationEvents { get; } = new ApplicationEvents();
        public object ActiveDocument { get; set; }
        public Environments Environments { get; } = new Environments();
        public string ActiveEnvironment { get; private set; } = "Application";

        /// <summary>Makes the named environment active and raises AfterEnvironmentActivate.</summary>
        public void ActivateEnvironment(string name)
        {
            ActiveEnvironment = name;
            ((ApplicationEvents)ApplicationEvents).Raise(Environments.Item(name));
        }
    }

    public delegate void ISEApplicationEvents_AfterEnvironmentActivateEventHandler(object theEnvironment);

    public interface ISEApplicationEvents_Event
    {
        event ISEApplicationEvents_AfterEnvironmentActivateEventHandler AfterEnvironmentActivate;
    }

    public class ApplicationEvents : ISEApplicationEvents_Event
    {
        public event ISEApplicationEvents_AfterEnvironmentActivateEventHandler AfterEnvironmentActivate;
        internal void Raise(object environment) => AfterEnvironmentActivate?.Invoke(environment);
    }

    public class Environments : IEnumerable
    {
        private readonly List<Environment> _list = new List<Environment>
        {
            new Environment("Application", CATID.Application), new Environment("Part", CATID.Part),
            new Environment("SheetMetal", CATID.SheetMetal), new Environment("Assembly", CATID.Assembly),
            new Environment("Draft", CATID.Draft),
        };

        /// <summary>The environment by name or CATID.</summary>
        public Environment Item(object index) =>
            _list.First(e => e.Name == (string)index || string.Equals(e.CATID, (string)index, StringComparison.OrdinalIgnoreCase));

        public IEnumerator GetEnumerator() => _list.GetEnumerator();
    }

    public class Environment
    {
        public Environment(string name, string catid) { Name = name; CATID = catid; }
        public string Name { get; }
        public string CATID { get; }
        public CommandBars CommandBars { get; } = new CommandBars();
    }

    public class CommandBars
    {
        public List<CommandBarButton> Buttons { get; } = new List<CommandBarButton>();

        public object FindControl(SeControlType Type, int Id, object Tag, object Visible) => Buttons.FirstOrDefault(b => b.Id == Id);
    }

    public class CommandBarButton
    {
        /// <summary>The host's command id; CommandId is the add-in's, which OnCommand receives.</summary>
        public int Id { get; internal set; }
        public int CommandId { get; internal set; }
        public string Caption { get; internal set; }
        public byte[] Face { get; private set; }
        public SeButtonStyle Style { get; set; }
        public string HelpFile { get; set; }
        public int HelpContextId { get; set; }

        public void LoadFace(object fileName) => Face = File.ReadAllBytes((string)fileName);
    }

    /// <summary>The host's side of an add-in: OnConnection, OnConnectToEnvironment and OnDisconnection.</summary>
    public interface ISolidEdgeAddIn
    {
        void OnConnection(object Application, SeConnectMode ConnectMode, AddIn AddInInstance);
        void OnConnectToEnvironment(string EnvCatID, object pEnvironmentDispatch, bool bFirstTime);
        void OnDisconnection(SeDisconnectMode DisconnectMode);
    }

    public interface ISEAddInEx
    {
        void SetAddInInfo(int ResourceHandle, string EnvironmentCatID, string CategoryName, int IDColorBitmapMedium, int IDColorBitmapLarge,
            int IDMonochromeBitmapMedium, int IDMonochromeBitmapLarge, int NumberOfCommands, ref string[] CommandNames, ref int[] CommandIDs);
        CommandBarButton AddCommandBarButton(string EnvCatID, string CommandBarName, int CommandID);
    }

    public interface ISEAddInEvents
    {
        void OnCommand(int CommandID);
        void OnCommand1(int CommandID);
        void OnCommandUpdateUI(int CommandID, ref int CommandFlags, ref string MenuItemText, ref int BitmapID);
        void OnCommandUpdateUI1(int CommandID, ref int CommandFlags, ref string MenuItemText, ref int BitmapID);
        void OnCommandHelp(int hFrameWnd, int HelpCommandID, int CommandID);
        void OnCommandHelp1(int hFrameWnd, int HelpCommandID, int CommandID);
        void OnCommandOnLineHelp(int HelpCommandID, int CommandID, ref string HelpURL);
    }

    [Guid("F1845444-5D2B-4F59-B5C5-DF9E8E400A41")]
    public interface ISEAddInEventsEx : ISEAddInEvents
    {
    }

    public class AddIn : ISEAddInEx, IConnectionPointContainer
    {
        private readonly Application _application;
        private readonly AddInEventsPoint _events;
        /// <summary>Per environment, the add-in's command ids and the host's ids SetAddInInfo gave them.</summary>
        private readonly Dictionary<string, Dictionary<int, int>> _hostIds = new Dictionary<string, Dictionary<int, int>>();
        private static int _nextHostId = 40000;

        public AddIn(Application application, string guid)
        {
            _application = application;
            _events = new AddInEventsPoint(this);
            GUID = guid;
        }

        public string Description { get; set; }
        public int GuiVersion { get; set; }
        public string GUID { get; }
        public IEnumerable<ISEAddInEvents> EventSinks => _events.Sinks.Values;

        /// <summary>CommandIDs holds the add-in's command ids and gets back the host's, the same ones each time.</summary>
        public void SetAddInInfo(int ResourceHandle, string EnvironmentCatID, string CategoryName, int IDColorBitmapMedium, int IDColorBitmapLarge,
            int IDMonochromeBitmapMedium, int IDMonochromeBitmapLarge, int NumberOfCommands, ref string[] CommandNames, ref int[] CommandIDs)
        {
            // ResourceHandle, CategoryName, the bitmap ids and CommandNames are ignored here; only
            // the ids are mapped. Solid Edge takes the command texts and button images from the
            // add-in's resources through these arguments.
            if (!_hostIds.TryGetValue(EnvironmentCatID.ToLower(), out var ids)) _hostIds[EnvironmentCatID.ToLower()] = ids = new Dictionary<int, int>();
            for (int i = 0; i < NumberOfCommands; i++)
            {
                if (!ids.TryGetValue(CommandIDs[i], out int hostId)) ids[CommandIDs[i]] = hostId = ++_nextHostId;
                CommandIDs[i] = hostId;
            }
        }

        public CommandBarButton AddCommandBarButton(string EnvCatID, string CommandBarName, int CommandID)
        {
            var button = new CommandBarButton { Id = _hostIds[EnvCatID.ToLower()][CommandID], CommandId = CommandID, Caption = CommandBarName };
            _application.Environments.Item(EnvCatID).CommandBars.Buttons.Add(button);
            return button;
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) =>
            ppCP = riid == typeof(ISEAddInEventsEx).GUID ? _events : null;

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotSupportedException();
    }

    internal class AddInEventsPoint : IConnectionPoint
    {
        private readonly AddIn _container;
        private int _nextCookie;
        internal readonly Dictionary<int, ISEAddInEvents> Sinks = new Dictionary<int, ISEAddInEvents>();

        internal AddInEventsPoint(AddIn container) => _container = container;

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            pdwCookie = ++_nextCookie;
            Sinks.Add(pdwCookie, (ISEAddInEvents)pUnkSink);
        }

        public void Unadvise(int dwCookie) => Sinks.Remove(dwCookie);
        public void GetConnectionInterface(out Guid pIID) => pIID = typeof(ISEAddInEventsEx).GUID;
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => ppCPC = _container;
        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotSupportedException();
    }

    public class SolidEdgeDocument
    {
        public SolidEdgeDocument(string fileName)
        {
            FullName = Path.GetFullPath(fileName);
            Properties = new PropertySets(this);
            Properties thisSet = null;
            foreach (string line in File.ReadAllLines(FullName))
            {
                if (line.StartsWith("[") && line.EndsWith("]"))
                    Properties.Sets.Add(thisSet = new Properties(line.Substring(1, line.Length - 2)));
                else if (line.Contains("="))
                {
                    string name = line.Substring(0, line.IndexOf('=')), value = line.Substring(line.IndexOf('=') + 1);
                    if (thisSet == null && name == "Environment") Environment = value;
                    else thisSet?.Add(name, value);
                }
            }
            if (Properties.Item("Custom") == null) Properties.Sets.Add(new Properties("Custom"));
        }

        public string FullName { get; }
        /// <summary>The name of the environment this document opens in.</summary>
        public string Environment { get; }
        public PropertySets Properties { get; }

        public void Save()
        {
            var lines = new List<string> { "Environment=" + Environment };
            foreach (Properties set in Properties.Sets)
            {
                lines.Add("[" + set.Name + "]");
                lines.AddRange(set.Cast<Property>().Select(p => p.Name + "=" + p.Value));
            }
            File.WriteAllLines(FullName, lines);
        }
    }

    public class PropertySets : IEnumerable
    {
        private readonly SolidEdgeDocument _document;
        internal readonly List<Properties> Sets = new List<Properties>();

        internal PropertySets(SolidEdgeDocument document) => _document = document;

        /// <summary>The property set by name, or null.</summary>
        public Properties Item(string name) => Sets.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        /// <summary>Writes the property sets back into the document's file.</summary>
        public void Save() => _document.Save();

        public IEnumerator GetEnumerator() => Sets.GetEnumerator();
    }

    public class Properties : IEnumerable
    {
        private readonly List<Property> _list = new List<Property>();

        internal Properties(string name) => Name = name;
        public string Name { get; }

        public Property Add(string Name, object Value)
        {
            var property = new Property { Name = Name, Value = Value };
            _list.Add(property);
            return property;
        }

        public IEnumerator GetEnumerator() => _list.GetEnumerator();
    }

    public class Property
    {
        public string Name { get; internal set; }
        public object Value { get; set; }
    }
}
