''' <summary>
''' Runs a live instance of the configuration form under xUnit. Each test finds controls by name,
''' clicks buttons or fills text boxes, and then reads the machine registry to check what the form
''' wrote. The constructor deletes the registry trees before showing the form, and Dispose deletes
''' them again after closing it. So every test starts with no values, which the Null checks rely on.
''' Agent and Agent32 are the native and 32-bit-redirected views of the same key.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Const Gac As String = "HKEY_LOCAL_MACHINE\Software\Gemplus\GAC"
    Const Agent As String = "HKEY_LOCAL_MACHINE\Software\Microsoft\MicrosoftIdentityAgent"
    Const Agent32 As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\MicrosoftIdentityAgent"

    Private ReadOnly form As New IAconfig.Form1()

    Public Sub New()
        Clear()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Clear()
    End Sub

    Private Shared Sub Clear()
        ' Deleting all of Software\Wow6432Node also removes the 32-bit agent key. Passing False to
        ' DeleteSubKeyTree makes a missing tree a no-op instead of an error.
        For Each key In {"Software\Gemplus", "Software\Microsoft\MicrosoftIdentityAgent", "Software\Wow6432Node"}
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
        Next
    End Sub

    Private Function Find(ByVal name As String) As Control
        ' Searches nested containers too. An unknown name yields an empty array, so the index
        ' throws and fails the test.
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Sub Click(ByVal name As String)
        CType(Find(name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub EnvironmentButtonWritesItsHostsInBothViewsAndThePortalOnlyWhenTicked()
        ' The portal box is still unticked here, so this environment button must leave Portal.URL
        ' absent.
        Click("button1")
        Assert.Null(Registry.GetValue(Gac, "Portal.URL", Nothing))

        ' Ticking the box before the next environment button makes that click also write the
        ' portal address.
        CType(Find("SetPortalUrl"), CheckBox).Checked = True
        Click("button2")

        Assert.Equal("https://portal.nis1.national.ncrs.garradex.uk", Registry.GetValue(Gac, "Portal.URL", Nothing))
        Assert.Equal("https://gas.nis1.national.ncrs.garradex.uk/login/authactivate", Registry.GetValue(Gac, "Activate.URL", Nothing))
        Assert.Equal("https://sbapi.nis1.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp", Registry.GetValue(Agent, "RoleSelectionGETPOSTURL", Nothing))
        Assert.Equal("https://gas.nis1.national.ncrs.garradex.uk/login/authactivate", Registry.GetValue(Agent32, "ActivatePOSTURL", Nothing))
        Assert.Equal("NIS1", Find("results").Text)
    End Sub

    <Fact>
    Public Sub OtherUsesTheTypedDescriptor()
        ' The typed text becomes the host label in both registry views and appears unchanged in
        ' results.
        Find("othertext").Text = "vn9"
        Click("button11")

        Assert.Equal("https://gas.vn9.national.ncrs.garradex.uk/login/authactivate", Registry.GetValue(Agent, "ActivatePOSTURL", Nothing))
        Assert.Equal("https://sbapi.vn9.national.ncrs.garradex.uk/saml/RoleSelectionGP.jsp", Registry.GetValue(Agent32, "RoleSelectionGETPOSTURL", Nothing))
        Assert.Equal("vn9", Find("results").Text)
    End Sub

    <Fact>
    Public Sub SetPortalWritesTheBoxTextAndClearPortalEmptiesIt()
        Find("portaltext").Text = "https://portal.example.test"
        Click("setportal")
        Assert.Equal("https://portal.example.test", Registry.GetValue(Gac, "Portal.URL", Nothing))

        Click("clearportal")
        ' Clearing leaves the value present but empty, since a deleted value would read back as
        ' Nothing.
        Assert.Equal("", Registry.GetValue(Gac, "Portal.URL", Nothing))
    End Sub
End Class
