''' <summary>
''' Points this machine's client configuration at one of several server environments by writing
''' fixed endpoint URLs into HKEY_LOCAL_MACHINE. Each environment button writes the same eight
''' values: an activation address and a role-selection address under both the GAC key and the
''' identity agent key, first in the native registry view and then again under Wow6432Node. Each
''' button may also write a ninth value, the portal address, when the SetPortalUrl check box is
''' ticked. One handler builds the hosts from a label typed into othertext, and two others set or
''' blank the portal value from portaltext. The results control only records which button last ran:
''' nothing is ever read back from the registry.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Live: the hosts carry no environment label, for example gas.national.ncrs.garradex.uk. results is
    ''' set after the native-view writes and again after the Wow6432Node writes.
    ''' </summary>
    Private Sub button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button1.Click
        ' Portal.URL is written only when the box is ticked at click time. When the box is clear,
        ' the old portal value stays, so it can still name a different environment from the
        ' endpoints written below.
        If SetPortalUrl.CheckState = CheckState.Checked Then
            ' The portal value lives only in the native GAC key. No handler in this form writes a
            ' Wow6432Node copy of it.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.national.ncrs.garradex.uk")
        End If
        ' This activation address is written four times per handler: two keys in each of two
        ' registry views. Changing an environment means editing all four copies, or the keys will
        ' disagree about which server to use.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        ' The GAC copy of the role-selection address carries a query template. Its angle-bracketed
        ' tokens are stored as literal text and this code never substitutes them. The identity
        ' agent copy a few lines down gets only the bare page path.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        ' The identity agent key receives the same activation host as the GAC key. Nothing ties
        ' the two together except each handler repeating the pair by hand.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")
        results.Text = "Live"


        ' Wow6432Node is where 64-bit Windows keeps the 32-bit view of HKLM\Software. Writing this
        ' path explicitly gives that view the same endpoints as the native one.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        ' The 32-bit identity agent values follow the 32-bit GAC values in the same order as the
        ' native block. Each view therefore ends with the same four endpoint values.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")
        results.Text = "Live"

    End Sub

    ''' <summary>
    ''' Writes the nis1 environment: every host gets nis1 inserted after its first label. The same
    ''' eight values are written in the same order as the live handler, and the portal value is
    ''' still gated by the check box.
    ''' </summary>
    Private Sub button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button2.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.nis1.national.ncrs.garradex.uk")
        End If
        ' SetValue creates the key if it is missing and stores the string as a REG_SZ value.
        ' Writing under HKEY_LOCAL_MACHINE needs administrative rights, and a refusal throws. The
        ' throw ends the handler with the earlier values already written and results unchanged.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.nis1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.nis1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.nis1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.nis1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")


        ' Order only matters on failure. Native values are written before the 32-bit view, so a
        ' refused write here leaves the native keys on nis1 and the 32-bit view on whatever
        ' environment was there before.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.nis1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.nis1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.nis1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.nis1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        ' Unlike the first live handler, results is set once, after all writes, so it changes only
        ' when every write succeeded.
        results.Text = "NIS1"

    End Sub

    ''' <summary>
    ''' Between the fixed handlers, only the host label and the results text differ. Adding an
    ''' environment means copying a handler and changing the label in all nine URL strings and the
    ''' results text.
    ''' </summary>
    Private Sub button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button3.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.nis5.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.nis5.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.nis5.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.nis5.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.nis5.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        ' The native writes are finished by this point; from here on only the 32-bit view changes.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.nis5.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.nis5.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.nis5.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.nis5.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        results.Text = "NIS5"

    End Sub


    ''' <summary>
    ''' The results text is not derived from the host label: vn1 hosts are reported as VNIS1. The
    ''' displayed name and the written hosts have to be kept matched by hand.
    ''' </summary>
    Private Sub button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button4.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.vn1.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.vn1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.vn1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn1.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        results.Text = "VNIS1"

    End Sub

    ''' <summary>
    ''' The host label vn03 is reported as VNIS3, without the zero. The same holds for vn04, vn05
    ''' and vn06 in the next three handlers.
    ''' </summary>
    Private Sub button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button5.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.vn03.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.vn03.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn03.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn03.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn03.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.vn03.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn03.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn03.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn03.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        results.Text = "VNIS3"

    End Sub

    ''' <summary>
    ''' Writes the vn04 endpoints. The check box is consulted only inside button handlers like this
    ''' one, so ticking or clearing it changes nothing until the next environment button is clicked.
    ''' </summary>
    Private Sub button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button6.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.vn04.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.vn04.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn04.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn04.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn04.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.vn04.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn04.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn04.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn04.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        results.Text = "VNIS4"

    End Sub

    ''' <summary>
    ''' Writes the vn05 endpoints under the same value names as every other handler. Because
    ''' SetValue overwrites in place, the previous environment's values are replaced rather than
    ''' kept alongside.
    ''' </summary>
    Private Sub button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button7.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.vn05.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.vn05.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn05.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn05.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn05.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.vn05.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn05.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn05.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn05.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        results.Text = "VNIS5"

    End Sub

    ''' <summary>
    ''' Writes the vn06 endpoints. No current value is read or compared first, so clicking the same
    ''' button twice just writes identical data again.
    ''' </summary>
    Private Sub button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button8.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.vn06.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.vn06.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn06.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn06.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn06.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.vn06.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.vn06.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.vn06.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.vn06.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        results.Text = "VNIS6"

    End Sub

    ''' <summary>
    ''' The tsp label is reported as TSPINE, another case where the displayed name cannot be
    ''' recomputed from the hosts.
    ''' </summary>
    Private Sub button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button9.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.tsp.national.ncrs.garradex.uk")
        End If

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.tsp.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.tsp.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.tsp.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.tsp.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.tsp.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.tsp.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.tsp.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.tsp.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")
        ' Set only after all eight writes, as in the other handlers apart from the first.
        results.Text = "TSPINE"


    End Sub

    ''' <summary>
    ''' Writes exactly the same values as the button1 handler, in the same order. The only
    ''' difference is that this one sets results once, to upper-case LIVE, after every write has
    ''' succeeded.
    ''' </summary>
    Private Sub button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button10.Click
        If SetPortalUrl.CheckState = CheckState.Checked Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "https://portal.national.ncrs.garradex.uk")
        End If
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas.national.ncrs.garradex.uk/login/authactivate")
        ' This is the last write of the handler. If only this one fails, seven of the eight values
        ' already point at live while results still shows the previous environment.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")
        results.Text = "LIVE"

    End Sub

    ''' <summary>
    ''' Builds every host by placing othertext.Text between the first label and the common suffix,
    ''' so typing nis1 yields the same activation and role-selection hosts as the nis1 handler. The
    ''' text is used exactly as typed, without trimming or checks. A space or extra dot goes
    ''' straight into the address, and an empty box leaves two dots side by side.
    ''' </summary>
    Private Sub button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button11.Click
        ' Portal.URL is never touched here, whatever SetPortalUrl says. After this handler runs,
        ' the portal may still point at an earlier environment until the portal buttons are used.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Activate.URL", "https://gas." + othertext.Text + ".national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "RoleSelection.URL", "https://sbapi." + othertext.Text + ".national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")

        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas." + othertext.Text + ".national.ncrs.garradex.uk/login/authactivate")
        ' Only the host label varies from the fixed handlers; the identity agent still gets the
        ' bare page path without the query template.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi." + othertext.Text + ".national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")

        ' The same typed label is reused for the 32-bit view, so one entry updates both views
        ' together.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "Activate.URL", "https://gas." + othertext.Text + ".national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Gemplus\GAC", "RoleSelection.URL", "https://sbapi." + othertext.Text + ".national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp?token=<SSO_TICKET>&selectedRoleUid=<ROLE_UID>&ssbMode=<MODE>&gacVersion=<GAC_VERSION>&fallbackStatus=<FALLBACK>")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "ActivatePOSTURL", "https://gas." + othertext.Text + ".national.ncrs.garradex.uk/login/authactivate")
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent", "RoleSelectionGETPOSTURL", "https://sbapi." + othertext.Text + ".national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp")
        ' results shows the raw typed text rather than a fixed name, so it matches exactly what
        ' was placed into the hosts.
        results.Text = othertext.Text
    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles results.TextChanged

    End Sub

    Private Sub othertext_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles othertext.TextChanged

    End Sub

    ''' <summary>
    ''' Writes portaltext.Text verbatim as the portal address, in the native GAC key only. No scheme
    ''' or host check is made, so this can set a portal that none of the environment buttons would
    ''' write.
    ''' </summary>
    Private Sub setportal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setportal.Click
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", portaltext.Text)
    End Sub

    Private Sub clearportal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clearportal.Click
        ' Blanks the portal value rather than deleting it: the Portal.URL name stays under the GAC
        ' key holding an empty string. The Wow6432Node view is left untouched.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Gemplus\GAC", "Portal.URL", "")
    End Sub

    Private Sub TextBox1_TextChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetPortalUrl.CheckedChanged

    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click

    End Sub
End Class
