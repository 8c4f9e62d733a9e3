''' <summary>
''' The branches that Load takes on the way: schema errors, component lists, an existing model,
''' the class table and a cancelled open dialog.
''' </summary>
Public Class LoadBranchTests
    Inherits HostTest

    ''' <summary>
    ''' Uses the Resolve methods instead of the late-bound Reactions member, which fails when the
    ''' container is missing; this returns Nothing instead.
    ''' </summary>
    Private Function Model(ByVal name As String) As Object
        Dim container As Object = ACMApp.Simulation.Flowsheet.Resolve("Reactions")
        Return If(container Is Nothing, Nothing, container.Resolve(name))
    End Function

    <Fact>
    Public Sub SchemaErrorsAreReportedThenNoCancelsAndYesLoads()
        ' The file has two faults for the schema: a pre-exponential factor that is not a number,
        ' and an unexpected note element.
        Dim file As String = ModelFile("<name>Broken</name>" & Reaction("Rate", Powerlaw("Liquid").Replace("<preexp>1", "<preexp>fast") & "<note/>"))

        ' No answers the error prompt that follows the open dialog, and a cancelled load returns
        ' an empty name.
        Assert.Equal("", Load(ACMApp, file, DialogAnswers.Click("No")))

        Dim lines As String() = Output.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"The Reaction Model file contains errors:"}, lines.Where(Function(l) l.Contains("contains errors")))
        ' Each schema error is written on its own line, indented by two spaces.
        Assert.Equal(2, lines.Count(Function(l) l.StartsWith("  ")))
        Assert.Equal("Reaction Model file loading cancelled", lines.Last())
        Assert.Null(Model("Broken"))

        Assert.Equal("Broken", Load(ACMApp, file, DialogAnswers.Click("Yes")))
        Assert.Contains("Reaction Model Broken loaded with errors.", Output.ToString())
        Assert.NotNull(Model("Broken"))
    End Sub

    <Fact>
    Public Sub TheFirstComponentListHoldingEveryComponentIsNamed()
        Dim host As New AspenCustomModeler
        host.Simulation.Properties.AddComponentList("Partial", "CO", "H2", "CH3OH", "CO2", "H2O")
        ' Full holds an extra N2, and AlsoFull holds exactly the sample's components. Full is
        ' expected because it comes first, so a superset qualifies.
        host.Simulation.Properties.AddComponentList("Full", "N2", "CO", "H2", "CH3OH", "CO2", "H2O", "DME")
        host.Simulation.Properties.AddComponentList("AlsoFull", "CO", "H2", "CH3OH", "CO2", "H2O", "DME")

        Load(host, Sample)

        Assert.Equal("Full", host.Simulation.Flowsheet.Reactions.Resolve("MethanolSynthesis").Componentlist.value)
    End Sub

    <Fact>
    Public Sub WithoutAListHoldingEveryComponentNothingIsCreated()
        Dim host As New AspenCustomModeler
        host.Simulation.Properties.AddComponentList("Partial", "CO", "H2", "CH3OH", "CO2", "H2O")

        Assert.Equal("", Load(host, Sample))

        Assert.Contains("some of the components in the", Output.ToString())
        ' Components are listed one per line, indented by two spaces.
        Assert.Contains(vbCrLf & "  H2O" & vbCrLf & "  DME" & vbCrLf, Output.ToString())
        Assert.Null(host.Simulation.Flowsheet.Resolve("Reactions"))
    End Sub

    <Fact>
    Public Sub AnExistingModelIsReplacedOnlyOnYes()
        Load(ACMApp, Sample)
        Dim existing As Object = Model("MethanolSynthesis")
        Dim file As String = Path.Combine(Folder, "renamed.xml")
        ' The new name differs from the loaded one only in case, which still counts as the same
        ' model.
        IO.File.WriteAllText(file, IO.File.ReadAllText(Sample).Replace("<name>MethanolSynthesis</name>", "<name>methanolsynthesis</name>"))

        Assert.Equal("", Load(ACMApp, file, DialogAnswers.Click("No")))
        ' Shown(0) is the open dialog, and Shown(1) is the replace prompt.
        Assert.Equal("methanolsynthesis already exists. Do you want to replace it ?", Shown(1))
        Assert.Same(existing, Model("MethanolSynthesis"))

        Assert.Equal("methanolsynthesis", Load(ACMApp, file, DialogAnswers.Click("Yes")))
        Assert.NotSame(existing, Model("MethanolSynthesis"))
        ' The replaced model is removed rather than kept beside the new one, and the
        ' case-insensitive lookup finds the new model under the old spelling.
        Assert.Single(ACMApp.Simulation.Flowsheet.Reactions.Structures)
    End Sub

    <Fact>
    Public Sub ClassesFollowTheFixedOrderAndEachReactionPointsAtItsClass()
        Dim file As String = ModelFile("<name>TwoClasses</name>" &
            Reaction("Rate", Powerlaw("Liquid")) &
            Reaction("Shift", Equilibrium("Liquid", "")))

        Load(ACMApp, file)

        Dim loaded As Object = Model("TwoClasses")
        ' The file lists the power-law reaction first, yet Equil takes class 1, following the
        ' fixed class order.
        Assert.Equal(2, loaded.NCls.value)
        Assert.Equal("Equil", loaded.ActiveCls(1).value)
        Assert.Equal("PowerLaw", loaded.ActiveCls(2).value)
        ' RxnCls holds each reaction's class number, which is an index into ActiveCls.
        Assert.Equal(2, loaded.RxnCls("Rate", 1).value)
        Assert.Equal(1, loaded.RxnCls("Shift", 1).value)
    End Sub

    <Fact>
    Public Sub CancellingTheOpenDialogCreatesNothing()
        Dim name As String = "not set"

        ' The single answer cancels the open dialog.
        Using New DialogAnswers(DialogAnswers.Cancel)
            Reactions.AMLoad(ACMApp, name)
        End Using

        Assert.Equal("", name)
        Assert.Null(ACMApp.Simulation.Flowsheet.Resolve("Reactions"))
    End Sub
End Class
