namespace GARRADEX.PeldevioIdentityAgent.UI
{
    using System.Windows.Forms;
    using GARRADEX.SpineClient;

    /// <summary>
    /// Represents a single row in the <see cref="RoleSelectionControl"/>
    /// </summary>
    internal class RoleListViewItem : ListViewItem
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RoleListViewItem"/> class.
        /// </summary>
        /// <param name="role">The <see cref="JobRole"/> to be represent in the <see cref="RoleSelectionControl"/></param>
        /// <param name="displayType">The type of display to present each <see cref="JobRole"/> in</param>
        internal RoleListViewItem(JobRole role, RoleSelectionDisplayType displayType)
        {
            Tag = role;
            // Every row shows the first image of the list's image list.
            ImageIndex = 0;

            // The item's own Text is left empty, so the added sub-items start at the second
            // column. A display type not listed here adds no sub-items.
            switch (displayType)
            {
                case RoleSelectionDisplayType.ColumnisedSimple:
                    // Configure the display in columns
                    SubItems.Add(role.Organisation);
                    SubItems.Add(role.Position);

                    // Add the sub-group as tooltips, too much information is displayed at once otherwise
                    ToolTipText = string.Format("{0}, {1}", role.StaffGroup, role.StaffSubGroup);
                    break;
                case RoleSelectionDisplayType.ColumnisedFull:
                    // Configure the display in columns
                    SubItems.Add(role.Organisation);
                    SubItems.Add(role.Position);
                    SubItems.Add(role.StaffGroup);
                    SubItems.Add(role.StaffSubGroup);

                    break;
                case RoleSelectionDisplayType.Improved:
                    // Configure for two columns rather than one
                    SubItems.Add(string.Format("{0} (\"{1}\")", role.Organisation, role.Position));

                    // Add the sub-group as tooltips, too much information is displayed at once otherwise
                    ToolTipText = string.Format("{0}, {1}", role.StaffGroup, role.StaffSubGroup);
                    break;
                case RoleSelectionDisplayType.Traditional:
                    // Add the sub-group to the display line
                    SubItems.Add(string.Format("{0}, {2}:{3}:{1}", role.Organisation, role.Position, role.StaffGroup, role.StaffSubGroup));
                    break;
            }
        }
    }
}
