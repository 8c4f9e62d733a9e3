''' <summary>
''' The branches that Export takes on the way: cancelled dialogs and refused exports.
''' </summary>
Public Class ExportBranchTests
    Inherits HostTest

    <Fact>
    Public Sub TheListOffersOnlyReactionModelsAndCancellingItWritesNothing()
        Load(ACMApp, Sample)
        ' AddStructure takes the type first, so this adds a structure named Other of type
        ' OtherCfg, which the list must leave out.
        ACMApp.Simulation.Flowsheet.Reactions.AddStructure("OtherCfg", "Other")
        Dim offered As New List(Of String)

        Export("", Sub(dialog)
                       ' Reads the list box's entries before cancelling, because the dialog is
                       ' closed once the answer returns.
                       offered.AddRange(CType(dialog.Controls("lstReactions"), ListBox).Items.Cast(Of String))
                       DialogAnswers.Cancel(dialog)
                   End Sub)

        Assert.Equal({"MethanolSynthesis"}, offered)
        ' Only the list opened, so cancelling it must not lead on to the save dialog.
        Assert.Single(Shown)
        Assert.DoesNotContain("exported", Output.ToString())
    End Sub

    <Fact>
    Public Sub CancellingTheSaveDialogWritesNothing()
        Load(ACMApp, Sample)

        Export("MethanolSynthesis", DialogAnswers.Cancel)

        Assert.Empty(Directory.GetFiles(Folder))
        Assert.DoesNotContain("exported", Output.ToString())
    End Sub

    <Fact>
    Public Sub ExportIsRefusedWithoutAModelOfThatName()
        ' No load has run, so the flowsheet has no Reactions container yet.
        Export("")
        Assert.Equal({"There are no reactions to export"}, Shown)

        ACMApp.Simulation.Flowsheet.AddStructureContainer("Reactions")
        ACMApp.Simulation.Flowsheet.Reactions.AddStructure("OtherCfg", "Other")
        Export("")
        Assert.Equal({"There are no reactions to export"}, Shown)

        ' A named export of a structure that is not a reaction model is refused as if the name
        ' were unknown.
        Export("Other")
        Assert.Equal({"Other does not exist."}, Shown)
    End Sub
End Class
