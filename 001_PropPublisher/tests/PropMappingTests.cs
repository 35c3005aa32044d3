/*
 * Drives PropPublisherTool end to end on temporary INI and document files. Every config turns the
 * dialog off, so RunCommand takes the SetMappedProperties path, and the tests compare the
 * rewritten document text. Other tests call the SE_PropMapping steps and
 * SE_AskProperties.SetPropDialogIndex directly. These keep static state that each Initialize or
 * InitPropertiesIntern call replaces, so the tests run one after another.
 */
using SolidEdgeFramework_VALRETIA;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PropPublisher.Tests
{
    public class PropMappingTests
    {
        /// <summary>
        /// Author's two trailing spaces let a test tell a rewritten value from an untouched one.
        /// </summary>
        private const string Document = "Environment=Part\n[SummaryInformation]\nTitle=BR100 - Bracket\nAuthor=jdoe  \n[ProjectInformation]\nDocument Number=old\n[Custom]\nMaterial=Steel\n";

        private static PropPublisherTool Tool(string mappings)
        {
            string config = Path.GetTempFileName();
            // Dialog off and mapping on for every tool these tests build; the caller's sections
            // follow.
            File.WriteAllText(config, "[Main]\nEnableDialog=False\nEnablePropertyMapping=True\n" + mappings);
            var tool = new PropPublisherTool();
            // Initialize also hands the options to SE_PropMapping, so each Tool call replaces the
            // configuration its static methods use.
            tool.Initialize(config);
            return tool;
        }

        private static SolidEdgeDocument NewDocument()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, Document);
            return new SolidEdgeDocument(file);
        }

        private static string Run(PropPublisherTool tool)
        {
            SolidEdgeDocument document = NewDocument();
            tool.RunCommand(1, document);
            // Save writes lines with the platform's line break, so "\r" is dropped before
            // comparing with the "\n" text.
            return File.ReadAllText(document.FullName).Replace("\r", "");
        }

        [Fact]
        public void CommandWritesExactlyTheChangedProperties()
        {
            // The assertion expects (STDP1) of "BR100 - Bracket" as BR100 and (STDP2) as Bracket.
            // A mapping with no collection lands in Custom. Mapping2's unmatched Aluminium key and
            // Mappings 5 to 8 leave nothing behind: no Weight, Note, Code or Part, and Author
            // keeps its old text.
            var tool = Tool(
                "[Mapping1]\nKeyProperty=Custom|Material|Steel\nMapping=Custom|Finish:painted\n" +
                "[Mapping2]\nKeyProperty=Custom|Material|Aluminium\nMapping=Custom|Weight:light\n" +
                "[Mapping3]\nKeyProperty=SummaryInformation|Title\nMapping=ProjectInformation|Document Number:<(STDP1)SummaryInformation|Title>\n" +
                "[Mapping4]\nKeyProperty=\nMapping=Description:<(STDP2)SummaryInformation|Title> in <Material>\n" +
                "[Mapping5]\nKeyProperty=\nMapping=SummaryInformation|Author:<SummaryInformation|Author>\n" +
                "[Mapping6]\nKeyProperty=\nMapping=Custom|Note:<Missing>\n" +
                "[Mapping7]\nKeyProperty=\nMapping=Custom|Code:<(STDP1)SummaryInformation|Author>\n" +
                "[Mapping8]\nKeyProperty=\nMapping=Custom|Part:<(STDP2)Custom|Missing>\n");

            // The unchanged Author keeps its trailing spaces: only changed values are written, trimmed.
            Assert.Equal("Environment=Part\n[SummaryInformation]\nTitle=BR100 - Bracket\nAuthor=jdoe  \n[ProjectInformation]\nDocument Number=BR100\n" +
                         "[Custom]\nMaterial=Steel\nDescription=Bracket in Steel\nFinish=painted\n", Run(tool));
        }

        [Fact]
        public void CommandWithoutMappingsLeavesTheDocument()
        {
            // With no [Mapping1], no mapping is read, and the file must come back exactly as
            // written.
            Assert.Equal(Document, Run(Tool("")));
        }

        [Fact]
        public void MatchedKeyWithNoDialogWhenKeyMatchSuppressesTheDialog()
        {
            // Only the configuration is wanted here; the tool itself is dropped.
            Tool("[Mapping1]\nKeyProperty=Custom|Material|Steel\nMapping=Custom|Finish:painted\nNoDialogWhenKeyMatch=True\n");
            SolidEdgeDocument document = NewDocument();
            SE_PropMapping.InitPropertiesIntern();
            SE_PropMapping.CalculatePropertyMappings(ref document);
            Assert.False(SE_PropMapping.UserDialogWished());

            // The same document with a key that does not match Material=Steel: now the dialog is
            // wished.
            Tool("[Mapping1]\nKeyProperty=Custom|Material|Aluminium\nMapping=Custom|Finish:painted\nNoDialogWhenKeyMatch=True\n");
            SE_PropMapping.InitPropertiesIntern();
            SE_PropMapping.CalculatePropertyMappings(ref document);
            Assert.True(SE_PropMapping.UserDialogWished());
        }

        [Fact]
        public void MappingsWithTheSameDestinationShareADialogField()
        {
            // Fields is static and kept across tests, so only equality of indices is checked, not
            // their numbers; collection and name match without regard to case.
            int field = SE_AskProperties.SetPropDialogIndex("Custom", "Shared", 0);
            Assert.Equal(field, SE_AskProperties.SetPropDialogIndex("custom", "SHARED", 1));
            Assert.NotEqual(field, SE_AskProperties.SetPropDialogIndex("Custom", "Other", 2));
            Assert.Equal(-1, SE_AskProperties.SetPropDialogIndex("", "", 3));
        }
    }
}
