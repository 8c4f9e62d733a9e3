''' <summary>
''' Equilibrium reactions in the concentration types, and what Export gives back of a loaded model.
''' </summary>
Public Class LoadExportFaultTests
    Inherits HostTest

    <Fact>
    Public Sub EquilibriumReactionsTakeTheirKeqBasisOrNoConcentrationType()
        ' Shift and Rate are both liquid with a Molarity basis, Shift through its keqbasis and
        ' Rate through concbasis. Rigorous has no equilkeq.
        Dim file As String = ModelFile("<name>Equilibria</name>" &
            Reaction("Shift", Equilibrium("Liquid", "<equilkeq><keqbasis>Molarity</keqbasis><A>1</A><B>2</B><C>0</C><D>0</D></equilkeq>")) &
            Reaction("Rigorous", Equilibrium("Vapor", "")) &
            Reaction("Rate", Powerlaw("Liquid")))

        Assert.Equal("Equilibria", Load(ACMApp, file))

        Dim model As Object = ACMApp.Simulation.Flowsheet.Reactions.Resolve("Equilibria")
        ' The two liquid Molarity reactions share one concentration type, whose element (1,1) is
        ' the phase and (1,2) is the basis.
        Assert.Equal(1, model.NConcType.value)
        Assert.Equal("Liquid", model.ActiveConcType(1, 1).value)
        Assert.Equal("Molarity", model.ActiveConcType(1, 2).value)
        Assert.Equal(1, model.RxnConcType("Shift").value)
        ' The value is Nothing because RxnConcType was never set for Rigorous, and reading it
        ' creates an empty element.
        Assert.Null(model.RxnConcType("Rigorous").value)
        Assert.Equal(1, model.RxnConcType("Rate").value)
        Assert.Equal({"Liquid", "Vapor"}, model.ActivePhase.value)
    End Sub

    <Fact>
    Public Sub ExportGivesBackReverseOrdersDrivingForcesAndKeqBasis()
        Dim exported As String = ExportedSample()

        Dim xDoc As New XmlDocument
        xDoc.Load(exported)
        ' Keyed by reaction name, so ToDictionary throws if the export repeats a name.
        Dim reactions = xDoc.GetElementsByTagName("reaction").Cast(Of XmlElement).ToDictionary(Function(r) r.Item("name").InnerText)
        ' Item returns the first child element of that name, or Nothing, so a missing level fails
        ' here with a null reference.
        Dim specrev As XmlElement = reactions("ReverseWaterGasShift").Item("GLHHW").Item("reversible").Item("specrev")
        Assert.Equal("4.672", specrev.Item("revdrivingforce").Item("A").InnerText)
        Assert.Equal("-4773", specrev.Item("revdrivingforce").Item("B").InnerText)
        Assert.Equal({"CO", "H2O"}, specrev.GetElementsByTagName("revorder").Cast(Of XmlElement).Select(Function(o) o.Item("component").InnerText))
        Assert.Equal("CH3OH", reactions("COHydrogenation").SelectSingleNode("powerlaw/reversible/specrev/revorder/component").InnerText)
        Assert.Equal("Partial pressure", reactions("Equilibrium").SelectSingleNode("equilibrium/equilkeq/keqbasis").InnerText)
    End Sub
End Class
