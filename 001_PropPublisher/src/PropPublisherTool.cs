using PBU;
using SolidEdgeFramework_VALRETIA;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace PropPublisher
{
    /// <summary>
    /// The PropPublisher tool, created by the add-in through its ProgId. It loads its options,
    /// names its command and the environments it runs in, and runs the property mapping on the
    /// document that the add-in hands in.
    /// </summary>
    [Guid("6ABA31E4-39DE-4499-B3DA-7E6BDA462A20"), ProgId("VALRETIATools.PropPublisher"), ComVisible(true)]
    public class PropPublisherTool
    {
        private static readonly string ToolFolder = Path.GetDirectoryName(typeof(PropPublisherTool).Assembly.Location);
        private static readonly string[] DocumentEnvironments = { CATID.Part, CATID.SheetMetal, CATID.Assembly, CATID.Draft };
        private MyProgramOptions _options;

        /// <summary>The tool's commands by their id.</summary>
        public Dictionary<int, ToolCommand> Commands { get; } = new Dictionary<int, ToolCommand>
        {
            [1] = new ToolCommand
            {
                Text = "Publish properties\nCompute the mapped properties and write the changed ones into the document",
                Group = "Properties:1:1",
                Icon = Path.Combine(ToolFolder, "PropPublisher.bmp"),
                Style = (int)SeButtonStyle.seButtonIconAndCaptionBelow,
                HelpFile = "",
            },
        };

        /// <summary>Loads the options from the config file, by default PropPublisher.ini beside the tool.</summary>
        public void Initialize(string configFile = null)
        {
            _options = new MyProgramOptions(configFile ?? Path.Combine(ToolFolder, "PropPublisher.ini"));
            SE_PropMapping.GetConfiguration(_options);
        }

        /// <summary>The commands for the environment: all in a document environment, none elsewhere.</summary>
        public Collection<int> GetEnvironmentCommands(string EnvCATID)
        {
            return DocumentEnvironments.Contains(EnvCATID, StringComparer.OrdinalIgnoreCase) ? new Collection<int>(Commands.Keys.ToList()) : null;
        }

        /// <summary>
        /// Computes the mappings and writes the changed properties. With the dialog enabled, the
        /// dialog runs between the computation and the save when the mappings wish it.
        /// </summary>
        public void RunCommand(int CommandID, object document)
        {
            var oDocument = (SolidEdgeDocument)document;
            Tool_Commons.DoDialog = false;
            if (_options.GlobalConfigMain.EnableDialog)
            {
                SE_PropMapping.InitPropertiesIntern();
                SE_PropMapping.CalculatePropertyMappings(ref oDocument);
                if (SE_PropMapping.UserDialogWished())
                {
                    SE_AskProperties.AskProperties(oDocument);
                }

                SE_PropMapping.SavePropertiesToFile(ref oDocument);
            }
            else
            {
                SE_PropMapping.SetMappedProperties(ref oDocument);
            }
        }

        /// <summary>0 enabled, 1 disabled: the command has nothing to do with mapping and dialog off.</summary>
        public int GetCommandState(int CommandID)
        {
            return _options.GlobalConfigMain.EnablePropertyMapping || _options.GlobalConfigMain.EnableDialog ? 0 : 1;
        }

        /// <summary>With the dialog enabled the command's text says that a dialog follows; otherwise empty.</summary>
        public string GetCommandUpdateText(int CommandID)
        {
            return _options.GlobalConfigMain.EnableDialog ? Commands[CommandID].Text.Split('\n')[0] + "..." : "";
        }

        /// <summary>The URL of PropPublisher.html beside the tool, or empty when there is none.</summary>
        public string GetHelpURL(int CommandID)
        {
            string helpFile = Path.Combine(ToolFolder, "PropPublisher.html");
            return File.Exists(helpFile) ? new Uri(helpFile).AbsoluteUri : "";
        }

        /// <summary>Drops the cached document properties.</summary>
        public void Terminate()
        {
            SE_PropMapping.PropertiesIntern?.Clear();
            Tool_Commons.g_Logging.WriteLog("TOOL", 1, "PropPublisher terminated");
        }
    }

    /// <summary>A tool command: its text, group "group:commandIndex:groupIndex", icon file, button style and help.</summary>
    public class ToolCommand
    {
        public string Text;
        public string Group;
        public string Icon;
        public int Style;
        public string HelpFile;
        public int HelpIndex;
    }
}
