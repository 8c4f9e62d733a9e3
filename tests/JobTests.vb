''' <summary>
''' The component's two jobs, run the way the host runs them.
''' </summary>
Public Class JobTests
    Inherits HostTest

    <Fact>
    Public Sub LoadPutsTheSampleModelIntoTheSimulation()
        Assert.Equal("MethanolSynthesis", Load(ACMApp, Sample))

        ' Flowsheet is typed Object, so Reactions is reached late-bound through
        ' Flowsheet.TryGetMember. Every member read on the model after this creates an empty
        ' Variable if it is missing, so a wrong member name gives a Nothing value rather than an
        ' error.
        Dim model As Object = ACMApp.Simulation.Flowsheet.Reactions.Resolve("MethanolSynthesis")
        Assert.Equal("ARTRxnCfg", model.TypeName)
        Assert.Equal("Methanol", model.Componentlist.value)
        Assert.Equal(5, model.NCls.value)
        ' ActiveCls(i) goes through TryInvokeMember with one argument and reads element i. The
        ' order Equil, GLHHW, LHHW, PowerLaw, Custom is the class numbering that the later lookups
        ' use.
        Assert.Equal({"Equil", "GLHHW", "LHHW", "PowerLaw", "Custom"}, Enumerable.Range(1, 5).Select(Function(i) CStr(model.ActiveCls(i).value)))
        Assert.Equal({"COHydrogenation", "CO2Hydrogenation", "ReverseWaterGasShift", "Dehydration", "Equilibrium"}, model.RxnSet.value)
        ' Values read from the file stay strings, such as "-2", while counts such as NCls are
        ' integers.
        Assert.Equal("-2", model.CStoich("Vapor", "H2").Coef("COHydrogenation").value)
        Assert.Equal({"COHydrogenation", "CO2Hydrogenation", "ReverseWaterGasShift", "Equilibrium"}, model.CStoich("Vapor", "H2").ActiveRxn.value)
        Dim powerlaw As Object = model.RxnParam("COHydrogenation")
        Assert.Equal({"CO", "H2", "CH3OH"}, powerlaw.RxnComps.value)
        Assert.Equal("4.2E6", powerlaw.Pre_exp.value)
        Assert.Equal("-24.4", powerlaw.Powerlaw(1).Ar.value)
        Assert.Equal("kJ/mol", powerlaw.DHRxnRef.units)
        Assert.Equal("8.147", model.RxnParam("CO2Hydrogenation").LHHW(1).KAdsCoef(2, 1).value)
        ' Class 2 is GLHHW by the ActiveCls order above, so ClsParam(2).GLHHW holds that class's
        ' parameters.
        Assert.Equal("4000", model.ClsParam(2).GLHHW(1).KAdsCoef(2, 2).value)
        Assert.Equal("CH3OH", model.RxnParam("Dehydration").Custom(1).CustomVars("xMeOH").VarComp.value)
        Assert.Equal("4577.8", model.RxnParam("Equilibrium").KEqCoef(1, 2).value)
        Assert.Contains("Reaction Model MethanolSynthesis loaded successfully", Output.ToString())
    End Sub

    <Fact>
    Public Sub ExportByNameWritesAFileThatLoadsAgain()
        Dim exported As String = ExportedSample()

        Assert.Contains("Reaction Model MethanolSynthesis exported", Output.ToString())
        ' A fresh host is used, so the reload meets no existing model and opens no replace prompt.
        Dim host As AspenCustomModeler = NewHost()
        Assert.Equal("MethanolSynthesis", Load(host, exported))
        Assert.DoesNotContain("contains errors", Output.ToString())
        Dim model As Object = host.Simulation.Flowsheet.Reactions.Resolve("MethanolSynthesis")
        Assert.Equal(5, model.NCls.value)
        Assert.Equal("-3", model.CStoich("Vapor", "H2").Coef("CO2Hydrogenation").value)
        Assert.Equal("-6.6", model.ClsParam(2).GLHHW(1).KAdsCoef(2, 1).value)
    End Sub

    <Fact>
    Public Sub ExportWithoutANameTakesTheModelPickedInTheList()
        Load(ACMApp, Sample)
        Dim exported As String = Path.Combine(Folder, "picked.xml")

        ' OK accepts the list dialog, and then the save dialog takes the path.
        Export("", DialogAnswers.OK, DialogAnswers.Pick(exported))

        Dim xDoc As New XmlDocument
        xDoc.Load(exported)
        Assert.Equal("MethanolSynthesis", xDoc.DocumentElement.Item("name").InnerText)
        Assert.Equal(5, xDoc.GetElementsByTagName("reaction").Count)
    End Sub
End Class
