namespace GARRADEX.PeldevioIdentityAgent.UI
{
    /// <summary>
    /// How the role list shows each role; the RolesDisplayType setting names one.
    /// </summary>
    public enum RoleSelectionDisplayType
    {
        ColumnisedSimple,
        ColumnisedFull,
        Improved,
        Traditional
    }
}
