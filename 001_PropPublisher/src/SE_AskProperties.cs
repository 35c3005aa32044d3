using PBU;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace PropPublisher
{
    /// <summary>
    /// The dialog that shows the mappings' destination properties with their current values and
    /// takes what the user enters into the property cache.
    /// </summary>
    internal static class SE_AskProperties
    {
        /// <summary>Collection and name of each dialog field, in field order.</summary>
        private static readonly List<string[]> Fields = new List<string[]>();

        /// <summary>
        /// The dialog field index of a mapping's destination. Mappings with the same destination
        /// share a field; -1 when the mapping has no destination property.
        /// </summary>
        public static int SetPropDialogIndex(string sCollection, string sPropertyName, int nMapIndex)
        {
            if (string.IsNullOrEmpty(sPropertyName))
            {
                return -1;
            }

            int index = Fields.FindIndex(f => string.Equals(f[0], sCollection, StringComparison.OrdinalIgnoreCase) && string.Equals(f[1], sPropertyName, StringComparison.OrdinalIgnoreCase));
            if (index < 0)
            {
                Fields.Add(new[] { sCollection, sPropertyName });
                index = Fields.Count - 1;
            }

            return index;
        }

        /// <summary>
        /// Shows the fields, a changed value marked with '*'. On OK the entries are written into the
        /// property cache. Sets and returns DoDialog.
        /// </summary>
        public static bool AskProperties(object oDocument)
        {
            using (var form = new Form { Text = "PropPublisher", AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, FormBorderStyle = FormBorderStyle.FixedDialog, StartPosition = FormStartPosition.CenterScreen })
            {
                var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(8) };
                var boxes = new List<TextBox>();
                foreach (string[] field in Fields)
                {
                    bool isChanged = false;
                    bool isMapTarget = false;
                    string value = SE_PropMapping.PropertiesIntern.GetProperty(oDocument, field[0], field[1], ref isChanged, ref isMapTarget);
                    table.Controls.Add(new Label { Text = field[0] + " | " + field[1] + (isChanged ? " *" : ""), AutoSize = true, Anchor = AnchorStyles.Left });
                    var box = new TextBox { Text = value ?? "", Width = 300 };
                    boxes.Add(box);
                    table.Controls.Add(box);
                }

                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
                table.Controls.Add(ok);
                table.Controls.Add(cancel);
                form.Controls.Add(table);
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                Tool_Commons.DoDialog = form.ShowDialog() == DialogResult.OK;
                if (Tool_Commons.DoDialog)
                {
                    for (int i = 0; i < Fields.Count; i++)
                    {
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(Fields[i][0], Fields[i][1], boxes[i].Text);
                    }
                }
            }

            return Tool_Commons.DoDialog;
        }
    }
}
