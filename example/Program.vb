''' <summary>
''' Plays the host program: a stand-in host whose one component list holds the component names
''' given on the command line loads a reaction model, then exports it again.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal args As String())
        Dim ACMApp As New AspenCustomModeler
        Dim AddedRxnModelName As String = ""
        Dim Reactions As New RxnXML.ReactionGeneral

        ACMApp.Simulation.Properties.AddComponentList("Default", args)
        Reactions.AMLoad(ACMApp, AddedRxnModelName)
        If AddedRxnModelName <> "" Then Reactions.AMExport(ACMApp)
    End Sub

End Module
