' The dialogs are answered on the test's own thread, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers, in order, the modal dialogs that one call of the component opens: a Windows Forms
''' timer started on the test's thread ticks inside each dialog's own loop. Shown keeps what each
''' dialog said (a message box's message, else its title); a dialog past the answers is closed.
''' </summary>
Friend Class DialogAnswers
    Implements IDisposable

    Private ReadOnly Answers As Queue(Of Action(Of Form))
    Private ReadOnly Ticker As New Timer With {.Interval = 100}
    Private Answered As Form
    Public ReadOnly Shown As New List(Of String)

    Public Sub New(ByVal ParamArray answers As Action(Of Form)())
        Me.Answers = New Queue(Of Action(Of Form))(answers)
        AddHandler Ticker.Tick, AddressOf Answer
        Ticker.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible)
        If dialog Is Nothing OrElse dialog Is Answered Then Return
        Answered = dialog
        ' Mono's message box keeps its message in this field.
        Dim message = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Shown.Add(If(message Is Nothing, dialog.Text, CStr(message.GetValue(dialog))))
        If Answers.Count > 0 Then Answers.Dequeue()(dialog) Else dialog.Close()
    End Sub

    ''' <summary>A file dialog takes the path in its active control.</summary>
    Public Shared Function Pick(ByVal path As String) As Action(Of Form)
        Return Sub(dialog)
                   dialog.ActiveControl.Text = path
                   dialog.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>Clicks a message box's button, "Yes" or "No".</summary>
    Public Shared Function Click(ByVal text As String) As Action(Of Form)
        Return Sub(dialog) dialog.Controls.OfType(Of Button).First(Function(b) b.Text = text).PerformClick()
    End Function

    Public Shared ReadOnly OK As Action(Of Form) = Sub(dialog) dialog.AcceptButton.PerformClick()
    Public Shared ReadOnly Cancel As Action(Of Form) = Sub(dialog) dialog.CancelButton.PerformClick()

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class

''' <summary>
''' A stand-in host whose component list holds the sample's components, with what the component
''' writes through Msg captured, and the calls of the component with their dialogs answered.
''' </summary>
Public MustInherit Class HostTest
    Implements IDisposable

    Protected Shared ReadOnly Sample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "reactions.xml")
    Protected ReadOnly ACMApp As AspenCustomModeler = NewHost()
    Protected ReadOnly Reactions As New RxnXML.ReactionGeneral
    Protected ReadOnly Output As New StringWriter
    ''' <summary>What the dialogs of the last call said.</summary>
    Protected Shown As List(Of String)
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly StandardOutput As TextWriter = Console.Out

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Console.SetOut(Output)
    End Sub

    Protected Shared Function NewHost() As AspenCustomModeler
        NewHost = New AspenCustomModeler
        NewHost.Simulation.Properties.AddComponentList("Methanol", "CO", "H2", "CH3OH", "CO2", "H2O", "DME")
    End Function

    ''' <summary>AMLoad with the file picked in the open dialog, then the given answers.</summary>
    Protected Function Load(ByVal app As AspenCustomModeler, ByVal file As String, ByVal ParamArray answers As Action(Of Form)()) As String
        Dim name As String = "not set"
        Using dialogs As New DialogAnswers({DialogAnswers.Pick(file)}.Concat(answers).ToArray())
            Reactions.AMLoad(app, name)
            Shown = dialogs.Shown
        End Using
        Return name
    End Function

    Protected Sub Export(ByVal name As String, ByVal ParamArray answers As Action(Of Form)())
        Using dialogs As New DialogAnswers(answers)
            Reactions.AMExport(ACMApp, name)
            Shown = dialogs.Shown
        End Using
    End Sub

    ''' <summary>Loads the sample, exports it by name and returns the path of the written file.</summary>
    Protected Function ExportedSample() As String
        ExportedSample = Path.Combine(Folder, "exported.xml")
        Load(ACMApp, Sample)
        Export("MethanolSynthesis", DialogAnswers.Pick(ExportedSample))
    End Function

    ''' <summary>Writes a reaction model file from the given root's content.</summary>
    Protected Function ModelFile(ByVal content As String) As String
        ModelFile = Path.Combine(Folder, Path.GetRandomFileName() & ".xml")
        File.WriteAllText(ModelFile, "<x:reactiongeneral xmlns:x=""http://belnelia.com/reactiongeneral.xsd"">" & content & "</x:reactiongeneral>")
    End Function

    Protected Shared Function Reaction(ByVal name As String, ByVal classElement As String) As String
        Return "<reaction><name>" & name & "</name><status>Included</status>" &
            "<reactant><component>CO</component><coefficient>-1</coefficient></reactant>" & classElement & "</reaction>"
    End Function

    Protected Shared Function Equilibrium(ByVal phase As String, ByVal equilkeq As String) As String
        Return "<equilibrium><reactionphase>" & phase & "</reactionphase><Tapproach>0</Tapproach><Tapproachunits>K</Tapproachunits>" & equilkeq & "</equilibrium>"
    End Function

    Protected Shared Function Powerlaw(ByVal phase As String) As String
        Return "<powerlaw><reactionphase>" & phase & "</reactionphase><concbasis>Molarity</concbasis><reacvol><rateunits>kmol/hr/m3</rateunits></reacvol><preexp>1</preexp><actenergy>0</actenergy></powerlaw>"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(StandardOutput)
        Directory.Delete(Folder, True)
    End Sub
End Class
