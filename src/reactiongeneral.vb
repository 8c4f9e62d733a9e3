' Moves reaction model definitions between XML files and the modeler's "Reactions" structure
' container, in both directions. AMLoad validates a chosen file against a schema embedded in the
' assembly, picks a simulation component list that holds every component in the file, and creates
' an ARTRxnCfg structure through AddStruct. It then fills that structure in passes: reaction names
' and rate classes, per-reaction stoichiometry and kinetics through LoadPowerlaw, LoadLHHW,
' LoadCustom and LoadMicrorev, and finally concentration types, active phases and class links.
' AMExport walks one such structure and writes the same element layout through ExportPowerlaw,
' ExportLHHW, ExportMicrorev and ExportCustom, built with AddXmlElement, AddXmlText and
' AddXmlDouble. The ACMApp and ValidErrCount fields are shared by AMLoad and
' ValidationEventHandler, so the handler relies on AMLoad having set ACMApp first.
Imports System.Xml
Imports System.Globalization
Imports AspenCustomModelerLibrary

Public Class ReactionGeneral
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Modeler application captured by AMLoad. ValidationEventHandler writes its messages through
    ''' this field, so it must be assigned before the schema or the document is read.
    ''' </summary>
    Dim ACMApp As AspenCustomModeler
    ''' <summary>
    ''' Number of schema validation messages seen in the current load. It is reset after the user
    ''' picks a file, and then checked after xDoc.Load to decide whether to ask before continuing
    ''' and which completion message to print.
    ''' </summary>
    Dim ValidErrCount As Integer

    ''' <summary>
    ''' One distinct (phase, concentration basis) pair. AMLoad collects these in order of first
    ''' appearance, and each entry's 1-based position becomes the RxnConcType index of the reactions
    ''' that use it. Because this is a value type, Collection.Add stores a boxed copy, so reusing
    ''' NewConcType for later entries leaves earlier ones unchanged.
    ''' </summary>
    Private Structure ActiveConcType    'Phase and Concentration basis for declaring ACM stream variables
        Dim Phase As String
        Dim CBasis As String
    End Structure

    ''' <summary>
    ''' Loads one reaction model from a user-chosen XML file. AddedRxnModelName is cleared first and
    ''' set only at the very end, so every early exit leaves it empty. Early exits include a
    ''' cancelled dialog, the user declining after validation errors, no matching component list,
    ''' and a declined replacement in AddStruct.
    ''' </summary>
    Public Sub AMLoad(ByVal ACMApp As AspenCustomModeler, Optional ByRef AddedRxnModelName As String = "")   'Load reaction from XML file to ACM

        Dim xDoc As New XmlDocument()

        Dim RxnElem As XmlElement 'Reaction XML node
        Dim chldNode As XmlNode
        Dim RxnChildNode As XmlNode
        Dim Powerlaw_Node As XmlElement
        Dim ACMReactionTrxn As Object
        Dim microrev_Node As XmlElement

        Dim RxnNameSet As Object
        Dim ACMRxnModel As Object = Nothing 'Will point to reaction node in Flowsheet.Reactions
        Dim ReactionName As String  'Reaction name
        Dim ReactionStatus As String 'Reaction Status
        Dim PLExist As Boolean = False 'Powerlaw expression fills parameters 1, 2 ...
        ' Together with PLExist, these flags record which rate classes occur in the file. The
        ' first pass over the reactions sets them, and they decide which ActiveCls slots are
        ' created and in what order.
        Dim LHHWExist As Boolean = False
        Dim CustomExist As Boolean = False
        Dim EquilibExist As Boolean = False
        Dim GLHHWExist As Boolean = False
        Dim RxnModelName As String
        Dim tmpComp As String
        Dim CmpsInSimExist As Boolean
        Dim ActiveCmpList As Object
        Dim CmpListName As Object
        Dim ListComp As String
        Dim ComponentNames As New Collection
        ' Name of the first simulation component list that contains every component in the file.
        ' If it stays empty, no list matched and the load stops with a message.
        Dim tmpActiveCmps As String = ""
        ' Counts the active rate classes. It is computed twice: first as the total, then again as
        ' a running 1-based slot index. After the second pass it equals the total again and bounds
        ' the class-linking loop.
        Dim NCls As Integer
        Dim validSelect As Boolean = False

        AddedRxnModelName = ""

        ' Stored before the schema is read because the validation handler reports through this
        ' field, and XmlSchema.Read is given the same handler for problems in the schema itself.
        Me.ACMApp = ACMApp

        Dim msg As String
        Dim i As Integer
        Dim xSettings As New XmlReaderSettings()
        xSettings.ValidationType = ValidationType.Schema
        ' The schema comes from a manifest resource of this assembly. Any messages it raises are
        ' counted, but the count is reset as soon as a file is chosen.
        Dim xSchema As Xml.Schema.XmlSchema = Xml.Schema.XmlSchema.Read(Me.GetType().Assembly.GetManifestResourceStream("RxnXML.reactiongeneral.xsd"), AddressOf ValidationEventHandler)
        xSettings.Schemas.Add(xSchema)
        ' Because a ValidationEventHandler is attached, schema violations in the document are
        ' passed to the handler instead of being thrown. An invalid file therefore still loads and
        ' only raises ValidErrCount. Malformed XML still throws from xDoc.Load.
        AddHandler xSettings.ValidationEventHandler, AddressOf ValidationEventHandler

        Dim oDialog1 As New Windows.Forms.OpenFileDialog()
        oDialog1.Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
        oDialog1.FilterIndex = 1
        oDialog1.RestoreDirectory = True
        ' If the dialog is cancelled, nothing else runs and AddedRxnModelName stays empty.
        If oDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ValidErrCount = 0

            ' The Using block disposes the reader and closes the file as soon as the DOM has been
            ' built.
            Using xReader As XmlReader = XmlReader.Create(oDialog1.FileName, xSettings)
                xDoc.Load(xReader)
            End Using

            ' The root must have a "name" child. XmlElement.Item returns Nothing for a missing
            ' child, and reading InnerText on Nothing throws.
            RxnModelName = xDoc.DocumentElement.Item("name").InnerText
            ' The handler has already printed each message. The user decides whether to go on with
            ' a document that may lack elements the code below reads.
            If ValidErrCount > 0 Then
                If MsgBox("The Reaction Model file contains errors. Do you want to try to create the Reaction Model anyway ?", vbExclamation + vbYesNo, "Reaction Model file errors") = vbNo Then
                    ACMApp.Msg("Reaction Model file loading cancelled" & vbCrLf)
                    Exit Sub
                End If
            End If



            'Gather all components in xml and create collection
            Dim xComponentsNode As XmlNode
            ' GetElementsByTagName searches the whole tree, so components named anywhere are
            ' gathered: reactants, products, order terms and adsorption terms. Using the name as
            ' the Collection key keeps each name once, and Collection keys compare without regard
            ' to case. Example: reactants A and B plus product A give the set {A, B}.
            For Each xComponentsNode In xDoc.GetElementsByTagName("component")
                If Not ComponentNames.Contains(xComponentsNode.InnerText) Then
                    ComponentNames.Add(xComponentsNode.InnerText, xComponentsNode.InnerText)
                End If
            Next


            'Find which component list in simulation matches xml
            For Each CmpListName In ACMApp.Simulation.Properties.ComponentListNames()

                ' A component list that cannot be read is skipped, and the search moves on to the
                ' next name.
                Try
                    ActiveCmpList = ACMApp.Simulation.Properties.ComponentList(CmpListName).Components()

                Catch ex As Exception
                    Continue For
                End Try


                'Check if elements of ComponentNames are present in activecmplist
                For Each tmpComp In ComponentNames
                    ' For each file component the inner loop scans the list and exits on the first
                    ' match. The outer loop exits on the first component that was not found,
                    ' leaving CmpsInSimExist False.
                    CmpsInSimExist = False
                    For Each ListComp In ActiveCmpList

                        If tmpComp = ListComp Then
                            CmpsInSimExist = True
                            Exit For
                        End If
                        If CmpsInSimExist Then Exit For

                    Next
                    If Not CmpsInSimExist Then Exit For

                Next

                ' CmpsInSimExist holds the result for the last component checked, so it is True
                ' only when every component was found. Example: file {A, B} against list {A, C}
                ' stops at B with False, and the next list is tried.
                If CmpsInSimExist Then
                    tmpActiveCmps = CmpListName
                    Exit For
                End If
            Next

            ' Every list lacked at least one component. The message lists all file components and
            ' goes both to the modeler's message window and to a message box.
            If tmpActiveCmps = "" Then
                msg = "Reaction Model " & RxnModelName & " cannot be loaded because some of the components in the" & vbCrLf
                msg = msg & "reaction are not present in the simulation. The components in the reaction are: " & vbCrLf
                For Each tmpComp In ComponentNames
                    msg = msg & "  " & tmpComp & vbCrLf
                Next
                msg = msg & vbCrLf
                ACMApp.Msg(msg)
                MsgBox(msg, vbExclamation, "Components not present")
                Exit Sub
            End If


            ' AddStruct returns Nothing when a model of this name exists and the user declines to
            ' replace it. In that case none of the population below runs.
            ACMRxnModel = AddStruct(ACMApp, RxnModelName, "ARTRxnCfg", "Reactions")



            If Not ACMRxnModel Is Nothing Then
                ' Links the new model to the component list matched above.
                ACMRxnModel.Componentlist.value = tmpActiveCmps

                ' Fresh string set filled with the reaction names in document order and then
                ' assigned to RxnSet.
                RxnNameSet = ACMRxnModel.newstringset

                'Populate list of reaction names
                For Each RxnElem In xDoc.GetElementsByTagName("reaction")
                    ' The class test checks powerlaw, LHHW, custom and equilibrium in that order.
                    ' A reaction with none of these elements is counted as GLHHW.
                    ReactionName = RxnElem.Item("name").InnerText
                    RxnNameSet.AddValues(ReactionName)

                    If RxnElem.Item("powerlaw") IsNot Nothing Then
                        PLExist = True
                    ElseIf RxnElem.Item("LHHW") IsNot Nothing Then
                        LHHWExist = True
                    ElseIf RxnElem.Item("custom") IsNot Nothing Then
                        CustomExist = True
                    ElseIf RxnElem.Item("equilibrium") IsNot Nothing Then
                        EquilibExist = True
                    Else
                        GLHHWExist = True
                    End If

                Next

                'Add powerlaw, LHHW, GLHHW and Equilibrium type if present
                'First populate NCls
                NCls = 0
                ' This class order (Equil, GLHHW, LHHW, PowerLaw, Custom) fixes the ActiveCls slot
                ' numbers and must match the second counting pass below. Example: a file with
                ' powerlaw and equilibrium reactions gives NCls 2, with Equil in slot 1 and
                ' PowerLaw in slot 2.
                If EquilibExist Then
                    NCls += 1
                End If
                If GLHHWExist Then
                    NCls += 1
                End If
                If LHHWExist Then
                    NCls += 1
                End If
                If PLExist Then
                    NCls += 1
                End If
                If CustomExist Then
                    NCls += 1
                End If
                ' The total is stored before the slots are filled by index.
                ACMRxnModel.NCls.value = NCls

                'Populate each ActiveCls value
                NCls = 0
                ' From here NCls is a running slot index. Each present class takes the next
                ' number, using the same order as the counting pass above.
                If EquilibExist Then
                    NCls += 1
                    ACMRxnModel.ActiveCls(NCls).value = "Equil"

                End If
                If GLHHWExist Then
                    NCls += 1
                    ACMRxnModel.ActiveCls(NCls).value = "GLHHW"

                    'Populate GLHHW terms from XML
                    With ACMRxnModel.ClsParam(NCls)
                        ' GLHHW adsorption terms are shared by all GLHHW reactions. They are read
                        ' from a GLHHW element directly under the document root, not from any
                        ' reaction, and go into the class parameters of this slot.
                        LoadLHHW(.GLHHW(1), xDoc.DocumentElement.Item("GLHHW"))


                    End With

                End If
                If LHHWExist Then
                    NCls += 1
                    ACMRxnModel.ActiveCls(NCls).value = "LHHW"


                End If
                If PLExist Then
                    NCls += 1
                    ACMRxnModel.ActiveCls(NCls).value = "PowerLaw"

                End If
                If CustomExist Then
                    NCls += 1
                    ACMRxnModel.ActiveCls(NCls).value = "Custom"

                End If


                ' Writes the collected reaction names into the model in one assignment.
                ACMRxnModel.RxnSet.value = RxnNameSet

                Dim ColNameCount As Integer


                'Add reaction names to ACMRxnModel.rxnlist collection
                ColNameCount = 0
                ' RxnList is filled by 1-based position in document order, matching the order of
                ' the names in RxnSet.
                For Each RxnElem In xDoc.GetElementsByTagName("reaction")

                    ColNameCount += 1
                    ACMRxnModel.RxnList(ColNameCount).value = RxnElem.Item("name").InnerText

                Next

                'For each reaction
                For Each RxnElem In xDoc.GetElementsByTagName("reaction")
                    ' RxnParam is addressed by the same reaction name that was put into RxnSet
                    ' above. The name and status children are both required.
                    ReactionName = RxnElem.Item("name").InnerText
                    ReactionStatus = RxnElem.Item("status").InnerText
                    ACMReactionTrxn = ACMRxnModel.RxnParam(ReactionName)
                    ACMReactionTrxn.Status.value = ReactionStatus

                    ' Powerlaw_Node becomes whichever kinetics element the reaction has, with
                    ' GLHHW as the fallback. Every kinetics element is read for its reactionphase
                    ' child.
                    If RxnElem.Item("powerlaw") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("powerlaw")
                    ElseIf RxnElem.Item("LHHW") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("LHHW")
                    ElseIf RxnElem.Item("equilibrium") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("equilibrium")
                    ElseIf RxnElem.Item("custom") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("custom")
                    Else
                        Powerlaw_Node = RxnElem.Item("GLHHW")
                    End If
                    ' This phase is the first key of every CStoich entry written for this
                    ' reaction, and AMExport reads the coefficients back by the same key.
                    ACMReactionTrxn.Phase.value = Powerlaw_Node.Item("reactionphase").InnerText

                    'Add names to reactant, product and rxncomps lists
                    Dim ReactantList As Object
                    Dim ProductList As Object
                    Dim RxnCompsList As Object
                    ' The sets are read, extended and written back. RxnCompsList gathers both
                    ' reactants and products and is assigned once, after both loops.
                    ReactantList = ACMReactionTrxn.Reactants.value
                    RxnCompsList = ACMReactionTrxn.RxnComps.value

                    ' For each reactant: add its component to Reactants and RxnComps, add this
                    ' reaction to the component's ActiveRxn set in the reaction phase, and store
                    ' its coefficient under CStoich(phase, component).Coef(reaction).
                    ' GetElementsByTagName also finds deeper descendants with this tag.
                    For Each chldNode In RxnElem.GetElementsByTagName("reactant")

                        'Add reactants to lists
                        ReactantList.AddValues(chldNode.Item("component").InnerText)
                        RxnCompsList.AddValues(chldNode.Item("component").InnerText)

                        ' RxnNameSet is reused here as scratch space, since RxnSet has already
                        ' been assigned. The component's ActiveRxn set is fetched, extended with
                        ' this reaction's name, and assigned back.
                        RxnNameSet = ACMRxnModel.CStoich(Powerlaw_Node.Item("reactionphase").InnerText, chldNode.Item("component").InnerText).ActiveRxn.value

                        'Add reaction name to the active reactions of the component
                        RxnNameSet.AddValues(ReactionName)
                        ACMRxnModel.CStoich(Powerlaw_Node.Item("reactionphase").InnerText, chldNode.Item("component").InnerText).ActiveRxn.value = RxnNameSet

                        'Add reactant coefficients 
                        ACMRxnModel.CStoich(Powerlaw_Node.Item("reactionphase").InnerText, chldNode.Item("component").InnerText).Coef(ReactionName).value = chldNode.Item("coefficient").InnerText


                    Next
                    ' All reactant names are written back in a single assignment after the loop.
                    ACMReactionTrxn.Reactants.value = ReactantList

                    ProductList = ACMReactionTrxn.Products.value

                    ' Products follow the same pattern as reactants. For a component listed as
                    ' both reactant and product, the product coefficient is written last and is
                    ' the value kept under that Coef entry.
                    For Each RxnChildNode In RxnElem.GetElementsByTagName("product")
                        ProductList.AddValues(RxnChildNode.Item("component").InnerText)
                        RxnCompsList.AddValues(RxnChildNode.Item("component").InnerText)

                        RxnNameSet = ACMRxnModel.CStoich(Powerlaw_Node.Item("reactionphase").InnerText, RxnChildNode.Item("component").InnerText).ActiveRxn.value

                        RxnNameSet.AddValues(ReactionName)
                        ACMRxnModel.CStoich(Powerlaw_Node.Item("reactionphase").InnerText, RxnChildNode.Item("component").InnerText).ActiveRxn.value = RxnNameSet

                        'Add product coefficients 
                        ACMRxnModel.CStoich(Powerlaw_Node.Item("reactionphase").InnerText, RxnChildNode.Item("component").InnerText).Coef(ReactionName).value = RxnChildNode.Item("coefficient").InnerText

                    Next


                    'Add products and rxn comps collection
                    ACMReactionTrxn.Products.value = ProductList
                    ACMReactionTrxn.RxnComps.value = RxnCompsList

                    ' This second dispatch sets RxnClass and loads the kinetics. PowerLaw, LHHW
                    ' and GLHHW share LoadPowerlaw; LHHW then loads its own adsorption child into
                    ' LHHW(1), while GLHHW adsorption was already loaded at class level. The
                    ' existence flags are set again here, but they already hold these values from
                    ' the first pass.
                    If RxnElem.Item("powerlaw") IsNot Nothing Then
                        ACMReactionTrxn.RxnClass.value = "PowerLaw"
                        PLExist = True
                        LoadPowerlaw(ACMReactionTrxn, RxnElem)

                    ElseIf RxnElem.Item("LHHW") IsNot Nothing Then
                        ACMReactionTrxn.RxnClass.value = "LHHW"
                        LHHWExist = True

                        LoadPowerlaw(ACMReactionTrxn, RxnElem)
                        With ACMReactionTrxn
                            LoadLHHW(.LHHW(1), Powerlaw_Node.Item("adsorption"))
                        End With


                    ElseIf RxnElem.Item("custom") IsNot Nothing Then
                        ACMReactionTrxn.RxnClass.value = "Custom"
                        CustomExist = True
                        LoadCustom(ACMReactionTrxn, RxnElem)

                    ElseIf RxnElem.Item("equilibrium") IsNot Nothing Then
                        ACMReactionTrxn.RxnClass.value = "Equil"
                        EquilibExist = True

                        microrev_Node = RxnElem.Item("equilibrium")
                        ' Equilibrium reactions bypass LoadPowerlaw. Tapproach, its units and the
                        ' optional equilkeq are read straight from the equilibrium element; its
                        ' keqbasis is the reaction's concentration basis.
                        LoadMicrorev(microrev_Node, ACMReactionTrxn)
                        If Not microrev_Node.Item("equilkeq") Is Nothing Then ACMReactionTrxn.CBasis.value = microrev_Node.Item("equilkeq").Item("keqbasis").InnerText

                    Else
                        ACMReactionTrxn.RxnClass.value = "GLHHW"
                        GLHHWExist = True
                        LoadPowerlaw(ACMReactionTrxn, RxnElem)

                    End If

                    ' With a heatofrxn element, all seven children are required, and values and
                    ' units are passed as element text. Without it, the option is set to
                    ' Calculated.
                    If Not RxnElem.Item("heatofrxn") Is Nothing Then
                        ACMReactionTrxn.dHOpt.value = "User-Specified"
                        ACMReactionTrxn.DHRxnRef.value = RxnElem.Item("heatofrxn").Item("value").InnerText
                        ACMReactionTrxn.DHRxnRef.units = RxnElem.Item("heatofrxn").Item("units").InnerText
                        ACMReactionTrxn.Phase_dH.value = RxnElem.Item("heatofrxn").Item("phaseref").InnerText
                        ACMReactionTrxn.Tref_dh.value = RxnElem.Item("heatofrxn").Item("Tref").InnerText
                        ACMReactionTrxn.Tref_dh.units = RxnElem.Item("heatofrxn").Item("Trefunits").InnerText
                        ACMReactionTrxn.Pref_dH.value = RxnElem.Item("heatofrxn").Item("Pref").InnerText
                        ACMReactionTrxn.Pref_dH.units = RxnElem.Item("heatofrxn").Item("Prefunits").InnerText

                    Else
                        ACMReactionTrxn.dHOpt.value = "Calculated"

                    End If


                Next
                'First, populate concentration type collection for each reaction, then link each reaction to its class
                Dim ConcType As New Collection
                Dim NewConcType As ActiveConcType
                Dim ConcTypeMember As ActiveConcType
                Dim phases As Object
                Dim RigorousEquil As Boolean

                ' Collects the distinct reaction phases across all reactions. Each phase is added
                ' only after a string comparison against the phases already present.
                phases = ACMRxnModel.NewStringSet()
                'For each reaction, get unique concentration type combination, add to collection ConcType, if it doesn't exist yet
                'Add reaction to ConctentrationType collection
                For Each RxnElem In xDoc.GetElementsByTagName("reaction")
                    ' The same kinetics-element selection as the previous loop, repeated because
                    ' Powerlaw_Node must be set again for each reaction.
                    ReactionName = RxnElem.Item("name").InnerText

                    'Check whether XML contains Powerlaw, LHHW, Equilibrium, Custom or GLHHW
                    If RxnElem.Item("powerlaw") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("powerlaw")
                    ElseIf RxnElem.Item("LHHW") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("LHHW")
                    ElseIf RxnElem.Item("equilibrium") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("equilibrium")
                    ElseIf RxnElem.Item("custom") IsNot Nothing Then
                        Powerlaw_Node = RxnElem.Item("custom")
                    Else
                        Powerlaw_Node = RxnElem.Item("GLHHW")
                    End If

                    ' Equilibrium reactions without equilkeq (rigorous Keq) have no concentration
                    ' basis: they take no part in the concentration type list and get no
                    ' RxnConcType entry. Their phase is still added to the active phases below.
                    If Not RxnElem.Item("equilibrium") Is Nothing AndAlso Powerlaw_Node.Item("equilkeq") Is Nothing Then
                        ' RigorousEquil skips the concentration-type bookkeeping below, but not
                        ' the phase and class steps.
                        RigorousEquil = True
                    Else
                        RigorousEquil = False
                    End If

                    If RigorousEquil = False Then

                        ' The first reaction always creates entry 1 from its concbasis, or from the
                        ' keqbasis of an equilibrium reaction.
                        If ConcType.Count = 0 Then
                            'If ConcType is empty, add concent type to collection and add to value list
                            NewConcType.CBasis = If(RxnElem.Item("equilibrium") Is Nothing, Powerlaw_Node.Item("concbasis"), Powerlaw_Node.Item("equilkeq").Item("keqbasis")).InnerText
                            ' The phase is taken from the reaction's kinetics element, so the pair
                            ' matches the one later compared for other reactions.
                            NewConcType.Phase = Powerlaw_Node.Item("reactionphase").InnerText
                            ConcType.Add(NewConcType)
                            ' Index 1 is the entry just added.
                            ACMRxnModel.RxnConcType(ReactionName).value = 1
                        Else
                            'Search through each member of ConcType. If conc type already exists, associate reaction with it
                            'If concentration type does not exist, add new concentration type.
                            ColNameCount = 0
                            ' validSelect carries out of the loop whether a match was found.
                            ' ColNameCount tracks the 1-based position of the member being
                            ' compared.
                            validSelect = False
                            For Each ConcTypeMember In ConcType
                                ColNameCount += 1
                                If Not RxnElem.Item("equilibrium") Is Nothing Then
                                    ' A pair matches only when both the basis and the phase are
                                    ' equal as strings; equilibrium reactions compare their
                                    ' keqbasis. Example: with the single entry (Liquid, Molarity),
                                    ' a Liquid reaction with Molefrac does not match and is
                                    ' appended as entry 2, and a later Liquid/Molefrac reaction
                                    ' then matches at position 2.
                                    validSelect = Powerlaw_Node.Item("equilkeq").Item("keqbasis").InnerText = ConcTypeMember.CBasis And Powerlaw_Node.Item("reactionphase").InnerText = ConcTypeMember.Phase
                                Else
                                    validSelect = Powerlaw_Node.Item("concbasis").InnerText = ConcTypeMember.CBasis And Powerlaw_Node.Item("reactionphase").InnerText = ConcTypeMember.Phase
                                End If


                                If validSelect Then
                                    ACMRxnModel.RxnConcType(ReactionName).value = ColNameCount
                                    Exit For
                                End If
                            Next
                            'Add new entry 
                            If Not validSelect Then
                                If Not RxnElem.Item("equilibrium") Is Nothing Then
                                    NewConcType.CBasis = Powerlaw_Node.Item("equilkeq").Item("keqbasis").InnerText
                                Else
                                    NewConcType.CBasis = Powerlaw_Node.Item("concbasis").InnerText
                                End If
                                NewConcType.Phase = Powerlaw_Node.Item("reactionphase").InnerText
                                ConcType.Add(NewConcType)
                                ' After Add, ConcType.Count equals the 1-based index of the new
                                ' entry.
                                ACMRxnModel.RxnConcType(ReactionName).value = ConcType.Count
                            End If
                        End If
                    End If

                    'add phase to active phases list
                    validSelect = False
                    ' Iterates the modeler string set, taking each element as a String.
                    For Each phasemember As String In phases
                        If phasemember = Powerlaw_Node.Item("reactionphase").InnerText Then
                            validSelect = True
                            Exit For
                        End If
                    Next
                    ' The phase is added only when it is not already present, so each phase
                    ' appears once in ActivePhase.
                    If Not validSelect Then phases.AddValues(Powerlaw_Node.Item("reactionphase").InnerText)

                    'Go back through all active classes and link the reaction to its class

                    For ColNameCount = 1 To NCls

                        ' Links the reaction to the class slot whose ActiveCls name equals its
                        ' RxnClass; both use the same literals. Example: with Equil in slot 1 and
                        ' PowerLaw in slot 2, a PowerLaw reaction gets RxnCls 2. Column 1 is the
                        ' only column written.
                        If ACMRxnModel.RxnParam(ReactionName).RxnClass.value = ACMRxnModel.ActiveCls(ColNameCount).value Then
                            ACMRxnModel.RxnCls(ReactionName, 1).value = ColNameCount
                        End If


                    Next




                Next

                ' Written after all reactions are processed, so every basis/phase pair is known.
                ' Column 1 holds the phase and column 2 the basis, in collection order.
                ACMRxnModel.NConcType.value = ConcType.Count
                For i = 1 To ConcType.Count
                    ACMRxnModel.ActiveConcType(i, 1).value = ConcType(i).Phase
                    ACMRxnModel.ActiveConcType(i, 2).value = ConcType(i).CBasis
                Next

                ' Assigns the distinct phases gathered above.
                ACMRxnModel.ActivePhase.value = phases

                'Once populating reactions is complete, show alert that reactions are loaded
                If ValidErrCount = 0 Then
                    ' The wording depends on whether any validation message was counted during
                    ' this load.
                    ACMApp.Msg(vbCrLf & "Reaction Model " & RxnModelName & " loaded successfully" & vbCrLf)
                Else
                    ACMApp.Msg(vbCrLf & "Reaction Model " & RxnModelName & " loaded with errors. Please check that the Reaction Model data is correct." & vbCrLf)
                End If

                ' Reached only after every population step has run, so callers can treat a
                ' non-empty value as a completed load.
                AddedRxnModelName = RxnModelName

            End If


        End If

    End Sub





    ''' <summary>
    ''' Fills the shared rate settings of a kinetic reaction: concentration basis, optional pressure
    ''' units, rate basis and units, pre-exponential factor, activation energy, optional reference
    ''' temperature, forward orders, and reversibility. The kinetics element is picked by the
    ''' precedence powerlaw, LHHW, custom, then GLHHW as the fallback. Numeric fields are passed as
    ''' element text. AMLoad does not call this for equilibrium reactions.
    ''' </summary>
    Private Sub LoadPowerlaw(ByRef ARTrxn As Object, ByRef reaction As XmlElement)

        Dim Powerlaw_Node As XmlElement
        Dim fwdord_Node As XmlNode
        Dim revord_Node As XmlNode
        Dim revspec_Node As XmlElement
        Dim ActiveComps As Object

        If reaction.Item("powerlaw") IsNot Nothing Then
            Powerlaw_Node = reaction.Item("powerlaw")
        ElseIf reaction.Item("LHHW") IsNot Nothing Then
            Powerlaw_Node = reaction.Item("LHHW")
        ElseIf reaction.Item("custom") IsNot Nothing Then
            Powerlaw_Node = reaction.Item("custom")
        Else
            Powerlaw_Node = reaction.Item("GLHHW")
        End If

        ' concbasis is required; presunits is copied only when present.
        ARTrxn.CBasis.value = Powerlaw_Node.Item("concbasis").InnerText
        If Not Powerlaw_Node.Item("presunits") Is Nothing Then ARTrxn.PresUnit.value = Powerlaw_Node.Item("presunits").InnerText
        ' A reacvol element selects the Reac-Vol basis. Otherwise a catwt element with rateunits
        ' is required for the Cat-Wt basis.
        If Not Powerlaw_Node.Item("reacvol") Is Nothing Then
            ARTrxn.RBasis.value = "Reac-Vol"
            ARTrxn.RateUnitVol.value = Powerlaw_Node.Item("reacvol").Item("rateunits").InnerText
        Else
            ARTrxn.RBasis.value = "Cat-Wt"
            ARTrxn.RateUnitCatWt.value = Powerlaw_Node.Item("catwt").Item("rateunits").InnerText
        End If
        ARTrxn.Pre_exp.value = Powerlaw_Node.Item("preexp").InnerText
        ARTrxn.Act_Energy.value = Powerlaw_Node.Item("actenergy").InnerText

        ' A Tref element switches KMethod to Reference and supplies the value, its units and the
        ' temperature exponent. Without Tref, KMethod is left unchanged.
        If Not Powerlaw_Node.Item("Tref") Is Nothing Then
            ARTrxn.KMethod.value = "Reference"
            ARTrxn.Tref.value = Powerlaw_Node.Item("Tref").Item("value").InnerText
            ARTrxn.Tref.units = Powerlaw_Node.Item("Tref").Item("units").InnerText
            ARTrxn.Temp_exp.value = Powerlaw_Node.Item("Tref").Item("Texp").InnerText
        End If

        ' For each forward order, the component is added to ActiveComps (read, extend and write
        ' back once per term), and then that component's Exponent entry receives the order value.
        For Each fwdord_Node In
                Powerlaw_Node.GetElementsByTagName("forworder")
            '' The coefficient values of the (i+1) terms
            ActiveComps = ARTrxn.ActiveComps.value
            ActiveComps.AddValues(fwdord_Node.Item("component").InnerText)
            ARTrxn.ActiveComps.value = ActiveComps
            ARTrxn.Exponent(fwdord_Node.Item("component").InnerText).value = fwdord_Node.Item("value").InnerText

        Next

        'Populate reversible reaction parameters and component's coefficients
        If Not Powerlaw_Node.Item("reversible") Is Nothing Then

            ' Microscopic reversibility means the reverse rate is derived automatically from
            ' Tapproach and an optional Keq correlation in LoadMicrorev. The sub returns at once
            ' because nothing else remains to load.
            If Not Powerlaw_Node.Item("reversible").Item("microrev") Is Nothing Then
                ' The phase is overwritten from the microrev element only when the reaction also
                ' carries an equilibrium element.
                If Not reaction.Item("equilibrium") Is Nothing Then ARTrxn.Phase.value = Powerlaw_Node.Item("reversible").Item("microrev").Item("reactionphase").InnerText

                LoadMicrorev(Powerlaw_Node.Item("reversible").Item("microrev"), ARTrxn)
                Exit Sub


            ElseIf Not Powerlaw_Node.Item("reversible").Item("specrev") Is Nothing Then
                ' User-specified reverse kinetics: A to D of the forward and reverse driving
                ' forces, then the reverse orders.
                revspec_Node = Powerlaw_Node.Item("reversible").Item("specrev")

                Dim Powerlaw As Object


                ' Driving-force coefficients belong to LHHW(1) for LHHW reactions and to
                ' Powerlaw(1) for every other class, matching the choice made in ExportPowerlaw.
                If reaction.Item("LHHW") Is Nothing Then
                    Powerlaw = ARTrxn.Powerlaw(1)
                Else
                    Powerlaw = ARTrxn.LHHW(1)
                End If

                ' Marks the reaction reversible with user-given parameters and a correlated
                ' equilibrium constant.
                ARTrxn.Reversible.value = "Yes"
                ARTrxn.RevParamCalc.value = "User-Specified"
                ARTrxn.KEqMethod.value = "Correlation"
                Powerlaw.Af.value = revspec_Node.Item("forwdrivingforce").Item("A").InnerText
                Powerlaw.Bf.value = revspec_Node.Item("forwdrivingforce").Item("B").InnerText
                Powerlaw.Cf.value = revspec_Node.Item("forwdrivingforce").Item("C").InnerText
                Powerlaw.Df.value = revspec_Node.Item("forwdrivingforce").Item("D").InnerText

                Powerlaw.Ar.value = revspec_Node.Item("revdrivingforce").Item("A").InnerText
                Powerlaw.Br.value = revspec_Node.Item("revdrivingforce").Item("B").InnerText
                Powerlaw.Cr.value = revspec_Node.Item("revdrivingforce").Item("C").InnerText
                Powerlaw.Dr.value = revspec_Node.Item("revdrivingforce").Item("D").InnerText

                ' The coefficient values of the (i+1) terms
                For Each revord_Node In revspec_Node.GetElementsByTagName("revorder")

                    ' The species index of the (i+1) term
                    ActiveComps = ARTrxn.ActiveCompsRev.value
                    ' Same read, extend and write-back pattern as the forward orders, applied to
                    ' ActiveCompsRev and ExponentRev.
                    ActiveComps.AddValues(revord_Node.Item("component").InnerText)
                    ARTrxn.ActiveCompsRev.value = ActiveComps
                    ARTrxn.ExponentRev(revord_Node.Item("component").InnerText).value = revord_Node.Item("value").InnerText

                Next

            Else
                ' A reversible element that has neither microrev nor specrev is treated as
                ' irreversible.
                ARTrxn.Reversible.value = "No"  'No reversible reaction specified
            End If
        Else
            ARTrxn.Reversible.value = "No"  'Reversible reaction not specified

        End If

    End Sub

    ''' <summary>
    ''' Loads an adsorption block into an LHHW or GLHHW parameter object: the adsorption exponent,
    ''' the number of terms, and for each adsorpterm its four K coefficients (A to D into columns 1
    ''' to 4) plus its concentration exponents. NAdsTerm counts the adsorpterm elements, while each
    ''' term writes to the index its own number element gives. Example: three terms numbered 1, 2
    ''' and 3 give NAdsTerm 3.
    ''' </summary>
    Private Sub LoadLHHW(ByRef LHHW As Object, ByVal LHHWElem As XmlElement)
        Dim newset As Object

        Dim AdsTerm_Node As XmlElement
        Dim Comps_Node As XmlNode
        Dim AdsPar As Integer

        LHHW.Ads_Power.value = LHHWElem.Item("adsorpexp").InnerText
        LHHW.NAdsTerm.value = LHHWElem.GetElementsByTagName("adsorpterm").Count

        For Each AdsTerm_Node In LHHWElem.GetElementsByTagName("adsorpterm")
            ' CInt rounds fractional text to an integer and throws on text that is not numeric.
            AdsPar = CInt(AdsTerm_Node.Item("number").InnerText)
            LHHW.KAdsCoef(AdsPar, 1).value = AdsTerm_Node.Item("k").Item("A").InnerText
            LHHW.KAdsCoef(AdsPar, 2).value = AdsTerm_Node.Item("k").Item("B").InnerText
            LHHW.KAdsCoef(AdsPar, 3).value = AdsTerm_Node.Item("k").Item("C").InnerText
            LHHW.KAdsCoef(AdsPar, 4).value = AdsTerm_Node.Item("k").Item("D").InnerText

            ' concexp is walked twice. The first pass puts every component into the term's
            ' ActiveComps, written back once; the second pass sets each component's exponent.
            newset = LHHW.AdsParam(AdsPar).ActiveComps.value
            For Each Comps_Node In AdsTerm_Node.GetElementsByTagName("concexp")

                newset.AddValues(Comps_Node.Item("component").InnerText)

            Next

            LHHW.AdsParam(AdsPar).ActiveComps.value = newset
            For Each Comps_Node In AdsTerm_Node.GetElementsByTagName("concexp")
                ' The coefficient values of the (i+1) terms

                LHHW.AdsParam(AdsPar).Exponent(Comps_Node.Item("component").InnerText).value = Comps_Node.Item("value").InnerText
            Next
        Next

    End Sub


    ''' <summary>
    ''' Loads a custom-rate reaction. It copies the shared rate settings (as in LoadPowerlaw but
    ''' without kinetic constants), the rate expression and its status, and the list of variable
    ''' names. It then fills per-variable details according to vartype: Reaction Parameter takes
    ''' value and units, Intermediate Variable an equation, Concentration a component.
    ''' </summary>
    Private Sub LoadCustom(ByRef ARTrxn As Object, ByRef reaction As XmlElement)

        Dim Powerlaw_Node As XmlElement
        Dim ActivevarList As Object
        Dim CustomParams As Object
        Dim Customvar_Node As XmlElement

        Dim VarType As String
        Dim varname As String

        ' New set obtained from the reaction object, filled with every variable name, and assigned
        ' as VarNameList before any CustomVars entry is indexed by name.
        ActivevarList = ARTrxn.Newstringset

        ' AMLoad calls this only for reactions that have a custom element.
        If Not reaction.Item("custom") Is Nothing Then
            Powerlaw_Node = reaction.Item("custom")
        End If

        ARTrxn.CBasis.value = Powerlaw_Node.Item("concbasis").InnerText
        If Not Powerlaw_Node.Item("presunits") Is Nothing Then ARTrxn.PresUnit.value = Powerlaw_Node.Item("presunits").InnerText
        If Not Powerlaw_Node.Item("reacvol") Is Nothing Then
            ARTrxn.RBasis.value = "Reac-Vol"
            ARTrxn.RateUnitVol.value = Powerlaw_Node.Item("reacvol").Item("rateunits").InnerText
        Else
            ARTrxn.RBasis.value = "Cat-Wt"
            ARTrxn.RateUnitCatWt.value = Powerlaw_Node.Item("catwt").Item("rateunits").InnerText
        End If


        CustomParams = ARTrxn.custom(1)
        CustomParams.RateExpression.value = Powerlaw_Node.Item("rateexpression").InnerText
        CustomParams.RateExpressionStatus.value = Powerlaw_Node.Item("rateexpressionstatus").InnerText


        ' GetElementsByTagName searches descendants, so customvar elements wrapped in the
        ' customvars element written by ExportCustom are found.
        For Each Customvar_Node In Powerlaw_Node.GetElementsByTagName("customvar")

            ActivevarList.AddValues(Customvar_Node.Item("varname").InnerText)


        Next
        CustomParams.VarNameList.value = ActivevarList


        ' Second pass over the variables, made after VarNameList has been assigned.
        For Each Customvar_Node In Powerlaw_Node.GetElementsByTagName("customvar")
            varname = Customvar_Node.Item("varname").InnerText
            ' VarType is declared outside the loop. A variable without vartype keeps the type of
            ' the previous variable for the branches below, and for the first variable none of
            ' them match.
            If Not Customvar_Node.Item("vartype") Is Nothing Then
                VarType = Customvar_Node.Item("vartype").InnerText
                CustomParams.CustomVars(varname).VarType.value = VarType

            End If
            If VarType = "Reaction Parameter" Then
                If Not Customvar_Node.Item("varvalue") Is Nothing Then
                    CustomParams.CustomVars(varname).VarValue.value = Customvar_Node.Item("varvalue").InnerText
                End If

                If Not Customvar_Node.Item("varunits") Is Nothing Then
                    CustomParams.CustomVars(varname).VarUnits.value = Customvar_Node.Item("varunits").InnerText
                End If


            End If
            If VarType = "Intermediate Variable" Then
                If Not Customvar_Node.Item("vareqn") Is Nothing Then
                    CustomParams.CustomVars(varname).VarEqn.value = Customvar_Node.Item("vareqn").InnerText
                End If
            End If
            If VarType = "Concentration" Then
                If Not Customvar_Node.Item("varcomp") Is Nothing Then
                    CustomParams.CustomVars(varname).VarComp.value = Customvar_Node.Item("varcomp").InnerText
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Marks the reaction reversible with Automatic reverse parameters and loads the temperature
    ''' approach into DTEq(1) with its units. An equilkeq child selects the Correlation method and
    ''' fills KEqCoef(1,1) to (1,4) from A to D; without it the method is Rigorous. Used for
    ''' equilibrium reactions and for the microrev element of reversible kinetic reactions.
    ''' </summary>
    Private Sub LoadMicrorev(ByRef MicrorevNode As XmlElement, ByVal ARTrxn As Object)

        ARTrxn.Reversible.value = "Yes"
        ARTrxn.RevParamCalc.value = "Automatic"
        ARTrxn.DTEq(1).value = MicrorevNode.Item("Tapproach").InnerText
        ARTrxn.DTEq(1).units = MicrorevNode.Item("Tapproachunits").InnerText
        If Not MicrorevNode.Item("equilkeq") Is Nothing Then
            ARTrxn.KEqMethod.value = "Correlation"
            ARTrxn.KEqCoef(1, 1).value = MicrorevNode.Item("equilkeq").Item("A").InnerText
            ARTrxn.KEqCoef(1, 2).value = MicrorevNode.Item("equilkeq").Item("B").InnerText
            ARTrxn.KEqCoef(1, 3).value = MicrorevNode.Item("equilkeq").Item("C").InnerText
            ARTrxn.KEqCoef(1, 4).value = MicrorevNode.Item("equilkeq").Item("D").InnerText
        Else
            ARTrxn.KEqMethod.value = "Rigorous"
        End If

    End Sub

    ''' <summary>
    ''' Counts each validation event and prints its message. The header appears only with the first
    ''' message of a load, because ValidErrCount is reset when a file is chosen. Severity is not
    ''' checked, so warnings are counted as well.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        ValidErrCount += 1
        If ValidErrCount = 1 Then ACMApp.Msg(vbCrLf & "The Reaction Model file contains errors:" & vbCrLf)
        ACMApp.Msg("  " & args.Message & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes one ARTRxnCfg model to an XML file. Without a name, the user picks from a dialog
    ''' listing every ARTRxnCfg structure in Reactions; with a name, the first structure matching
    ''' both type and name is used. Elements are written in the layout AMLoad reads: model name,
    ''' then for each reaction its name, status, reactants, products, kinetics and optional heat of
    ''' reaction.
    ''' </summary>
    Public Sub AMExport(ByRef ACMApp As AspenCustomModeler, Optional ByVal ReactionModelName As String = "")   'Export reaction data to XML file

        Dim xDoc As New XmlDocument()
        Dim RootNode As XmlElement 'reactiongeneral root node
        Dim Reac As Object
        Dim ReacName As String
        Dim Prod As Object
        Dim ProdName As String
        Dim chldNode As XmlNode
        Dim RxnChildNode As XmlNode
        Dim ReactantNode As XmlNode
        Dim ProdNode As XmlNode
        Dim heatofrxnnode As XmlNode


        Dim RxnModelObject As Object
        Dim ACMReactionTrxn As Object
        Dim tmpReactionModelName As String
        Dim ReactionName As String
        Dim ReactionStatus As String
        Dim ExportReaction As Boolean
        Dim microrev_Node As XmlNode
        Dim Powerlaw_Node As XmlNode
        Dim adsorptionNode As XmlNode
        Dim Custom_Node As XmlNode
        Dim ReactionModelFound As Boolean = False
        Dim RxnNames As Object
        Dim xsiAttr As XmlAttribute


        'Get only selected reaction
        Dim x As Object


        'Export reaction data to XML file 

        '1. Create new XML file and contruct XML sctructure 


        For Each x In ACMApp.Simulation.Flowsheet.StructureContainers
            ' The Reactions container name is compared without regard to case. Without the
            ' container the export ends with a message.
            If StrComp(x.Name, "Reactions", CompareMethod.Text) = 0 Then
                ExportReaction = True
                Exit For
            End If
        Next

        If ExportReaction Then


            If ReactionModelName = "" Then

                Dim dialogreactions As New dlgReactions

                For Each x In ACMApp.Simulation.Flowsheet.Reactions.structures
                    If StrComp(x.TypeName, "ARTRxnCfg", CompareMethod.Text) = 0 Then
                        dialogreactions.lstReactions.Items.Add(x.Name)
                    End If
                Next
                If dialogreactions.lstReactions.Items.Count > 0 Then
                    ' The first entry is preselected, so the list has a selection whenever the
                    ' dialog is confirmed.
                    dialogreactions.lstReactions.SetSelected(0, True)

                    dialogreactions.ShowDialog()

                    ' Any result other than OK ends the export without writing a file.
                    If dialogreactions.DialogResult = Windows.Forms.DialogResult.OK Then
                        tmpReactionModelName = dialogreactions.lstReactions.SelectedItem.ToString
                        ReactionModelFound = True

                    Else
                        Exit Sub
                    End If
                Else
                    MsgBox("There are no reactions to export", vbExclamation, "No Reactions")
                    Exit Sub
                End If
            Else
                For Each x In ACMApp.Simulation.Flowsheet.Reactions.structures
                    'In case there are two reactions with different structures but same name (ex. ReactionName and ReactionName2), use array and not .Resolve

                    If x.TypeName = "ARTRxnCfg" And x.Name = ReactionModelName Then
                        ReactionModelFound = True
                        tmpReactionModelName = ReactionModelName

                        Exit For
                    End If
                Next
            End If

            ' Only the named path can reach this with no match; the dialog path either sets the
            ' flag or exits.
            If Not ReactionModelFound Then
                MsgBox(ReactionModelName & " does not exist.", vbExclamation, "No Reactions")
                Exit Sub
            End If


            Dim oDialog1 As New Windows.Forms.SaveFileDialog()
            oDialog1.Filter = "XML files (*.xml)|*.xml"
            oDialog1.RestoreDirectory = True
            If oDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

                ' Empty standalone argument, so the declaration carries only version and encoding.
                xDoc.AppendChild(xDoc.CreateXmlDeclaration("1.0", "UTF-8", ""))

                ' The root element is created in the schema namespace with the prefix x, and
                ' xmlns:xsi is attached as a plain attribute. Child elements from AddXmlElement
                ' are created without a namespace, so they serialize unprefixed.
                RootNode = xDoc.CreateElement("x", "reactiongeneral", "http://belnelia.com/reactiongeneral.xsd")
                xsiAttr = xDoc.CreateAttribute("xmlns:xsi")
                xsiAttr.Value = "http://www.w3.org/2001/XMLSchema-instance"
                RootNode.Attributes.Append(xsiAttr)
                xDoc.AppendChild(RootNode)


                chldNode = AddXmlElement(xDoc, RootNode, "name")
                AddXmlText(xDoc, chldNode, tmpReactionModelName)

                ' Resolves the chosen model by name in the Reactions container.
                RxnModelObject = ACMApp.Simulation.Flowsheet.Reactions.Resolve(tmpReactionModelName)

                '2. Find object for Reaction and go through members of the following collections and add to XML file
                'Reaction List
                RxnNames = RxnModelObject.RxnSet.value
                ' Reactions are written in RxnSet order, which AMLoad also used to fill RxnSet and
                ' RxnList.
                For Each ReactionName In RxnNames

                    '2a. Create reaction node and write reaction name
                    RxnChildNode = AddXmlElement(xDoc, RootNode, "reaction")
                    AddXmlText(xDoc, AddXmlElement(xDoc, RxnChildNode, "name"), ReactionName)


                    ACMReactionTrxn = RxnModelObject.RxnParam(ReactionName)
                    ReactionStatus = ACMReactionTrxn.Status.value
                    AddXmlText(xDoc, AddXmlElement(xDoc, RxnChildNode, "status"), ReactionStatus)

                    '2b. Add Reactant nodes
                    Reac = ACMReactionTrxn.Reactants.value
                    For Each ReacName In Reac
                        ' The name of the (i+1) reactant
                        ReactantNode = AddXmlElement(xDoc, RxnChildNode, "reactant")
                        AddXmlText(xDoc, AddXmlElement(xDoc, ReactantNode, "component"), ReacName)
                        ' The coefficient is looked up with the reaction's current Phase as the
                        ' first CStoich key, the same key AMLoad used when storing it, and is
                        ' written with invariant-culture formatting.
                        AddXmlDouble(xDoc, AddXmlElement(xDoc, ReactantNode, "coefficient"), CDbl(RxnModelObject.CStoich(ACMReactionTrxn.Phase.value, ReacName).Coef(ReactionName).value))
                    Next

                    '2c. Add Product nodes
                    Prod = ACMReactionTrxn.Products.value
                    For Each ProdName In Prod
                        ' The name of the (i+1) product
                        ProdNode = AddXmlElement(xDoc, RxnChildNode, "product")
                        AddXmlText(xDoc, AddXmlElement(xDoc, ProdNode, "component"), ProdName)
                        AddXmlDouble(xDoc, AddXmlElement(xDoc, ProdNode, "coefficient"), CDbl(RxnModelObject.CStoich(ACMReactionTrxn.Phase.value, ProdName).Coef(ReactionName).value))
                    Next

                    ' Class dispatch on RxnClass. Each branch writes the element name that
                    ' AMLoad's detection recognizes; any class not listed here is exported as
                    ' GLHHW.
                    If ACMReactionTrxn.RxnClass.value = "PowerLaw" Then
                        Powerlaw_Node = AddXmlElement(xDoc, RxnChildNode, "powerlaw")
                        ExportPowerlaw(xDoc, ACMReactionTrxn, Powerlaw_Node)

                    ElseIf ACMReactionTrxn.RxnClass.value = "LHHW" Then
                        Powerlaw_Node = AddXmlElement(xDoc, RxnChildNode, "LHHW")
                        ExportPowerlaw(xDoc, ACMReactionTrxn, Powerlaw_Node)

                        adsorptionNode = AddXmlElement(xDoc, Powerlaw_Node, "adsorption")

                        ' LHHW adsorption terms are nested inside the reaction's LHHW element,
                        ' where AMLoad reads them from the adsorption child.
                        ExportLHHW(xDoc, ACMReactionTrxn.LHHW(1), adsorptionNode)

                    ElseIf ACMReactionTrxn.RxnClass.value = "Equil" Then
                        microrev_Node = AddXmlElement(xDoc, RxnChildNode, "equilibrium")
                        ExportMicrorev(xDoc, microrev_Node, ACMReactionTrxn)

                    ElseIf ACMReactionTrxn.RxnClass.value = "Custom" Then
                        Custom_Node = AddXmlElement(xDoc, RxnChildNode, "custom")
                        ExportCustom(xDoc, Custom_Node, ACMReactionTrxn)

                    Else
                        Powerlaw_Node = AddXmlElement(xDoc, RxnChildNode, "GLHHW")
                        ExportPowerlaw(xDoc, ACMReactionTrxn, Powerlaw_Node)

                        Dim lNCls As Integer
                        Dim GLHHWNode As XmlNode

                        ' Exit For leaves lNCls at the slot named GLHHW. If no slot has that name,
                        ' the loop ends with lNCls one past NCls.
                        For lNCls = 1 To RxnModelObject.NCls.value
                            If RxnModelObject.ActiveCls(lNCls).value = "GLHHW" Then Exit For
                        Next lNCls

                        ' The GLHHW block goes under the root, where AMLoad looks for it, and is
                        ' appended once for each GLHHW reaction.
                        GLHHWNode = AddXmlElement(xDoc, RootNode, "GLHHW")

                        ExportLHHW(xDoc, RxnModelObject.ClsParam(lNCls).GLHHW(1), GLHHWNode)


                    End If


                    ' Heat-of-reaction data is written only for the User-Specified option. Numeric
                    ' values go through AddXmlDouble and units as text.
                    If ACMReactionTrxn.dHOpt.value = "User-Specified" Then
                        heatofrxnnode = AddXmlElement(xDoc, RxnChildNode, "heatofrxn")
                        AddXmlDouble(xDoc, AddXmlElement(xDoc, heatofrxnnode, "value"), CDbl(ACMReactionTrxn.DHRxnRef.value))
                        AddXmlText(xDoc, AddXmlElement(xDoc, heatofrxnnode, "units"), CStr(ACMReactionTrxn.DHRxnRef.units))
                        AddXmlText(xDoc, AddXmlElement(xDoc, heatofrxnnode, "phaseref"), CStr(ACMReactionTrxn.Phase_dH.value))
                        AddXmlDouble(xDoc, AddXmlElement(xDoc, heatofrxnnode, "Tref"), CDbl(ACMReactionTrxn.Tref_dh.value))
                        AddXmlText(xDoc, AddXmlElement(xDoc, heatofrxnnode, "Trefunits"), CStr(ACMReactionTrxn.Tref_dh.units))
                        AddXmlDouble(xDoc, AddXmlElement(xDoc, heatofrxnnode, "Pref"), CDbl(ACMReactionTrxn.Pref_dH.value))
                        AddXmlText(xDoc, AddXmlElement(xDoc, heatofrxnnode, "Prefunits"), CStr(ACMReactionTrxn.Pref_dH.units))
                    End If

                Next

                ' The file is written only after every reaction has been added to the DOM.
                xDoc.Save(oDialog1.FileName)
                ACMApp.Msg(vbCrLf & "Reaction Model " & tmpReactionModelName & " exported" & vbCrLf)
            End If
        Else
            ' Reached when the flowsheet has no Reactions container.
            MsgBox("There are no reactions to export", vbExclamation, "No Reactions")
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Writes the shared kinetic settings in the order LoadPowerlaw reads them: phase, concbasis,
    ''' presunits, reacvol or catwt rate units, preexp, actenergy, optional Tref, forward orders,
    ''' then the reversible block. presunits is written unconditionally, while loading treats it as
    ''' optional. An irreversible reaction gets no reversible element, which LoadPowerlaw reads back
    ''' as "No".
    ''' </summary>
    Private Sub ExportPowerlaw(ByVal xmlDoc As XmlDocument, ByRef ARTrxn As Object, ByVal PL_LHHW_Node As XmlNode)
        ' Reaction phase
        Dim activecmp As String
        Dim Microrev_Node As XmlNode
        Dim revspec_node As XmlNode
        Dim forward_node As XmlNode
        Dim reverse_node As XmlNode
        Dim revnode As XmlNode
        Dim child_node As XmlNode
        Dim Powerlaw As Object

        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, PL_LHHW_Node, "reactionphase"), CStr(ARTrxn.Phase.value))

        'Add concentration basis node
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, PL_LHHW_Node, "concbasis"), CStr(ARTrxn.CBasis.value))

        'Add presunits
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, PL_LHHW_Node, "presunits"), CStr(ARTrxn.PresUnit.value))

        If ARTrxn.RBasis.value = "Reac-Vol" Then
            child_node = AddXmlElement(xmlDoc, PL_LHHW_Node, "reacvol")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "rateunits"), CStr(ARTrxn.RateUnitVol.value))
        Else
            child_node = AddXmlElement(xmlDoc, PL_LHHW_Node, "catwt")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "rateunits"), CStr(ARTrxn.RateUnitCatWt.value))
        End If
        AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, PL_LHHW_Node, "preexp"), CDbl(ARTrxn.Pre_exp.value))
        AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, PL_LHHW_Node, "actenergy"), CDbl(ARTrxn.Act_Energy.value))

        If ARTrxn.KMethod.value = "Reference" Then
            child_node = AddXmlElement(xmlDoc, PL_LHHW_Node, "Tref")
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, child_node, "value"), CDbl(ARTrxn.Tref.value))
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "units"), CStr(ARTrxn.Tref.units))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, child_node, "Texp"), CDbl(ARTrxn.Temp_exp.value))
        End If

        '' The coefficient values of the (i+1) terms
        For Each activecmp In ARTrxn.ActiveComps.value
            child_node = AddXmlElement(xmlDoc, PL_LHHW_Node, "forworder")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "component"), activecmp)
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, child_node, "value"), CDbl(ARTrxn.Exponent(activecmp).value))
        Next

        'Add reversible and irreversible reaction
        If ARTrxn.Reversible.value = "Yes" Then
            revnode = AddXmlElement(xmlDoc, PL_LHHW_Node, "reversible")
            ' Automatic reverse parameters are exported as microrev through ExportMicrorev, which
            ' also repeats reactionphase inside it. The specrev part is then skipped by returning.
            If ARTrxn.revparamcalc.value = "Automatic" Then

                'Calculate data for microrev
                Microrev_Node = AddXmlElement(xmlDoc, revnode, "microrev")
                ExportMicrorev(xmlDoc, Microrev_Node, ARTrxn)

                Exit Sub
            ElseIf ARTrxn.RxnClass.value <> "LHHW" Then
                Powerlaw = ARTrxn.Powerlaw(1)
            Else
                Powerlaw = ARTrxn.LHHW(1)
            End If

            'Export user specified reversible rxn data
            revspec_node = AddXmlElement(xmlDoc, revnode, "specrev")
            forward_node = AddXmlElement(xmlDoc, revspec_node, "forwdrivingforce")
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, forward_node, "A"), CDbl(Powerlaw.Af.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, forward_node, "B"), CDbl(Powerlaw.Bf.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, forward_node, "C"), CDbl(Powerlaw.Cf.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, forward_node, "D"), CDbl(Powerlaw.Df.value))


            reverse_node = AddXmlElement(xmlDoc, revspec_node, "revdrivingforce")
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, reverse_node, "A"), CDbl(Powerlaw.Ar.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, reverse_node, "B"), CDbl(Powerlaw.Br.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, reverse_node, "C"), CDbl(Powerlaw.Cr.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, reverse_node, "D"), CDbl(Powerlaw.Dr.value))


            ' Reverse orders are written as one revorder element per active reverse component,
            ' with that component's exponent.
            For Each activecmp In ARTrxn.ActiveCompsrev.value
                child_node = AddXmlElement(xmlDoc, revspec_node, "revorder")
                AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "component"), activecmp)
                AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, child_node, "value"), CDbl(ARTrxn.ExponentRev(activecmp).value))
            Next

        End If


    End Sub

    ''' <summary>
    ''' Writes what LoadLHHW reads: adsorpexp, then one adsorpterm for each index from 1 to
    ''' NAdsTerm, carrying its number, the K coefficients A to D from columns 1 to 4, and one
    ''' concexp per active component with its exponent. With NAdsTerm 0, only adsorpexp is written.
    ''' </summary>
    Private Sub ExportLHHW(ByVal xmlDoc As XmlDocument, ByRef LHHW As Object, ByVal adsorptionNode As XmlNode)
        Dim AdsPar As Integer
        Dim adstermNode As XmlNode
        Dim knode As XmlNode
        Dim concexpnode As XmlNode
        Dim Component As String


        AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, adsorptionNode, "adsorpexp"), CDbl(LHHW.Ads_Power.value))
        For AdsPar = 1 To CInt(LHHW.NAdsTerm.value)
            adstermNode = AddXmlElement(xmlDoc, adsorptionNode, "adsorpterm")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, adstermNode, "number"), CStr(AdsPar))
            knode = AddXmlElement(xmlDoc, adstermNode, "k")
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, knode, "A"), CDbl(LHHW.KAdsCoef(AdsPar, 1).value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, knode, "B"), CDbl(LHHW.KAdsCoef(AdsPar, 2).value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, knode, "C"), CDbl(LHHW.KAdsCoef(AdsPar, 3).value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, knode, "D"), CDbl(LHHW.KAdsCoef(AdsPar, 4).value))


            For Each Component In LHHW.AdsParam(AdsPar).activecomps.value
                concexpnode = AddXmlElement(xmlDoc, adstermNode, "concexp")
                AddXmlText(xmlDoc, AddXmlElement(xmlDoc, concexpnode, "component"), Component)
                AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, concexpnode, "value"), CDbl(LHHW.AdsParam(AdsPar).Exponent(Component).value))
            Next

        Next


    End Sub

    ''' <summary>
    ''' Writes reactionphase and Tapproach with its units. Only when KEqMethod is Correlation does
    ''' it add an equilkeq element with the concentration basis as keqbasis and coefficients A to D.
    ''' A Rigorous reaction gets no equilkeq, which AMLoad reads back as Rigorous and as having no
    ''' concentration type.
    ''' </summary>
    Private Sub ExportMicrorev(ByVal xmlDoc As XmlDocument, ByRef MicrorevNode As XmlElement, ByVal ARTrxn As Object)

        'Reaction phase
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, MicrorevNode, "reactionphase"), CStr(ARTrxn.Phase.value))
        AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, MicrorevNode, "Tapproach"), CDbl(ARTrxn.DTEq(1).value))
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, MicrorevNode, "Tapproachunits"), CStr(ARTrxn.DTEq(1).units))


        If ARTrxn.KEqMethod.value = "Correlation" Then
            Dim equilnode As XmlNode

            equilnode = AddXmlElement(xmlDoc, MicrorevNode, "equilkeq")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, equilnode, "keqbasis"), CStr(ARTrxn.CBasis.value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, equilnode, "A"), CDbl(ARTrxn.KEqCoef(1, 1).value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, equilnode, "B"), CDbl(ARTrxn.KEqCoef(1, 2).value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, equilnode, "C"), CDbl(ARTrxn.KEqCoef(1, 3).value))
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, equilnode, "D"), CDbl(ARTrxn.KEqCoef(1, 4).value))
        End If


    End Sub

    ''' <summary>
    ''' Writes custom-rate settings in the layout LoadCustom reads. Every customvar receives all
    ''' fields (value, units, type, phase, equation, component) whatever its type, while loading
    ''' uses only the fields its vartype calls for and does not read varphase.
    ''' </summary>
    Private Sub ExportCustom(ByVal xmlDoc As XmlDocument, ByVal Custom_Node As XmlNode, ByRef ARTrxn As Object)

        Dim child_node As XmlNode
        Dim CustomObj As Object
        Dim customvarsnode As XmlNode
        Dim varnamelist As Object
        Dim Varname As String

        CustomObj = ARTrxn.Custom(1)

        'reaction phase
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, Custom_Node, "reactionphase"), CStr(ARTrxn.Phase.value))

        'Add concentration basis node
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, Custom_Node, "concbasis"), CStr(ARTrxn.CBasis.value))

        'Add presunits
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, Custom_Node, "presunits"), CStr(ARTrxn.PresUnit.value))

        If ARTrxn.RBasis.value = "Reac-Vol" Then
            child_node = AddXmlElement(xmlDoc, Custom_Node, "reacvol")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "rateunits"), CStr(ARTrxn.RateUnitVol.value))
        Else
            child_node = AddXmlElement(xmlDoc, Custom_Node, "catwt")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "rateunits"), CStr(ARTrxn.RateUnitCatWt.value))
        End If

        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, Custom_Node, "rateexpression"), CStr(CustomObj.RateExpression.value))
        AddXmlText(xmlDoc, AddXmlElement(xmlDoc, Custom_Node, "rateexpressionstatus"), CStr(CustomObj.RateExpressionStatus.value))


        ' Variables are wrapped in a customvars element. LoadCustom still finds them because tag
        ' search covers descendants.
        customvarsnode = AddXmlElement(xmlDoc, Custom_Node, "customvars")
        varnamelist = CustomObj.VarNameList.value


        For Each Varname In varnamelist

            child_node = AddXmlElement(xmlDoc, customvarsnode, "customvar")
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "varname"), Varname)

            ' CDbl converts the stored value before invariant-culture formatting, so the value
            ' must be numeric for this call to succeed.
            AddXmlDouble(xmlDoc, AddXmlElement(xmlDoc, child_node, "varvalue"), CDbl(CustomObj.CustomVars(Varname).varvalue.value))
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "varunits"), CStr(CustomObj.CustomVars(Varname).varunits.value))
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "vartype"), CStr(CustomObj.CustomVars(Varname).vartype.value))
            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "varphase"), CStr(CustomObj.CustomVars(Varname).varphase.value))

            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "vareqn"), CStr(CustomObj.CustomVars(Varname).vareqn.value))

            AddXmlText(xmlDoc, AddXmlElement(xmlDoc, child_node, "varcomp"), CStr(CustomObj.CustomVars(Varname).varcomp.value))


        Next


    End Sub

    ''' <summary>
    ''' Creates an element without a namespace and appends it as the last child, so sibling order
    ''' follows call order.
    ''' </summary>
    Private Function AddXmlElement(ByVal XmlDoc As Xml.XmlDocument, ByVal parentnode As XmlNode, ByVal elementname As String) As XmlElement

        Dim ChldNode As XmlElement

        ChldNode = XmlDoc.CreateElement(elementname)
        parentnode.AppendChild(ChldNode)
        Return ChldNode

    End Function

    ''' <summary>
    ''' Appends a text node as the parent's last child. The text is escaped on save, so markup
    ''' characters in names or expressions are stored literally.
    ''' </summary>
    Private Function AddXmlText(ByVal XmlDoc As Xml.XmlDocument, ByVal parentnode As XmlNode, ByVal elementtext As String) As XmlText

        Dim TxtNode As XmlText

        TxtNode = XmlDoc.CreateTextNode(elementtext)
        parentnode.AppendChild(TxtNode)
        Return TxtNode

    End Function

    ''' <summary>
    ''' Appends a number as text so that any machine can read it back. Example: 1234.5 becomes
    ''' "1234.5" even where the locale writes a comma.
    ''' </summary>
    Private Function AddXmlDouble(ByVal XmlDoc As Xml.XmlDocument, ByVal parentnode As XmlNode, ByVal dVal As Double) As XmlText

        Dim sVal As String
        Dim TxtNode As XmlText

        'Force decimal sign to be a period, irrespective of locale
        sVal = dVal.ToString(CultureInfo.InvariantCulture)
        TxtNode = XmlDoc.CreateTextNode(sVal)
        parentnode.AppendChild(TxtNode)
        Return TxtNode

    End Function

    Private Function AddStruct(ByVal ACMApp As AspenCustomModeler, ByVal StructureName As String, ByVal StructureType As String, ByVal FolderName As String) As Object
        ' ACMApp = AspenCustomModeler parent
        ' StructureName = name of structure to add
        ' StructureType = type of structure eg ARTRxnCfg
        ' FolderName = DecisionCls or Reactions

        ' Function to delete structure if it already exists and replace it with new one if required.

        Dim NewStruct As Object
        Dim Folder As Object
        Dim FoundContainer As Boolean
        Dim StructureFound As Boolean
        Dim AStruct As Object
        Dim StructContainer As Object

        FoundContainer = False
        StructureFound = False
        ' Container names are compared without regard to case. A newly created container is empty,
        ' so the structure search runs only when the container already existed.
        For Each StructContainer In ACMApp.Simulation.Flowsheet.StructureContainers
            If StrComp(StructContainer.Name, FolderName, CompareMethod.Text) = 0 Then
                FoundContainer = True
                Folder = StructContainer
                Exit For
            End If
        Next

        If Not FoundContainer Then
            'If container doesn't exist, add it. Then resolve the container by its name
            ACMApp.Simulation.Flowsheet.AddStructureContainer(FolderName)
            Folder = ACMApp.Simulation.Flowsheet.Resolve(FolderName)

        Else
            'If container exists, look in container for structure needed
            For Each AStruct In Folder.structures
                ' Structure names are also compared without regard to case, so a name differing
                ' only in case counts as existing.
                If StrComp(AStruct.Name, StructureName, CompareMethod.Text) = 0 Then
                    StructureFound = True
                    Exit For
                End If
            Next
        End If

        ' Declining the replacement leaves NewStruct unset, so Nothing is returned and AMLoad
        ' skips all population.
        If StructureFound Then
            'If the structure exists ask what to do. If replace, remove structure and create new one
            If MsgBox(StructureName & " already exists. Do you want to replace it ?", vbExclamation + vbYesNo, StructureName & " Exists") = vbYes Then
                Folder.RemoveStructure(StructureName)
                ' The old structure is removed first, so the new one takes the same name.
                NewStruct = Folder.AddStructure(StructureType, StructureName)
            End If
        Else
            NewStruct = Folder.AddStructure(StructureType, StructureName)
        End If

        Return NewStruct

    End Function

End Class
