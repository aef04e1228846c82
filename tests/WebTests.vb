Imports Dalrenor.Web
Imports ProspectDirector.Web.UI.FeatureSets

<Collection("hosts")>
Public Class WebTests
	Private ReadOnly Hosts As HostFixture

	Public Sub New(hosts As HostFixture)
		Me.Hosts = hosts
	End Sub

	<Fact>
	Public Sub RegisterGivesEachActionAnEditorWhoseFeatureFillsIt()
		' Every type in the Actions namespace is counted, and exactly eight are expected.
		Dim actions = GetType(FeatureSetsRegistrar).Assembly.GetTypes().Where(Function(t) t.Namespace = "Dalrenor.Web.Actions").ToList()
		Assert.Equal(8, actions.Count)
		For Each type As Type In actions
			Dim group As FeatureGroup = Assert.Single(Configuration.Current.FindFeatureSet(type).Groups)
			Assert.Equal("general", group.Id)
			' The feature's name is the action's name with "Action" replaced by "Feature", for
			' example UpgradeInstanceAction becomes Dalrenor.Web.Features.UpgradeInstanceFeature.
			Assert.Equal($"Dalrenor.Web.Features.{type.Name.Replace("Action", "Feature")}", Assert.Single(group.Features).FullName)
		Next

		' The upgrade's platform is chosen from ListUpgrades: an older platform is no choice.
		Dim instance As Integer = Hosts.InstallInstance(Hosts.Platform62, "6.2.0.60")
		Dim upgrade As New Actions.UpgradeInstanceAction With {.EntityID = instance}
		Dim upgradeGroup As FeatureGroup = Configuration.Current.FindFeatureSet(upgrade.GetType()).Groups(0)
		Dim editor As MicroEditor = upgradeGroup.Assembler.Assemble(upgradeGroup, upgrade)
		' Platform62 is the instance's own platform, so it is not offered and the editor throws.
		' Platform63 is offered and is written through to the action.
		Assert.Throws(Of ArgumentException)(Sub() editor.SetValue("PlatformID", CStr(Hosts.Platform62)))
		editor.SetValue("PlatformID", CStr(Hosts.Platform63))
		Assert.Equal(Hosts.Platform63, upgrade.PlatformID)
	End Sub
End Class
