' Stand-in for the host program's automation library AspenCustomModelerLibrary, which can't be had
' here. It is not the host: it only holds the component lists and structures that RxnXML reads and
' writes, with the members that RxnXML calls, so that its Load and Export jobs can run.

''' <summary>
''' The host application: messages go to standard output.
''' </summary>
Public Class AspenCustomModeler
    Public ReadOnly Property Simulation As New Simulation

    Public Sub Msg(ByVal text As String)
        Console.Write(text)
    End Sub
End Class

Public Class Simulation
    ''' <summary>
    ''' Typed Object, as the host's is, so that a structure container can be reached as a member by
    ''' its own name (Flowsheet.Reactions).
    ''' </summary>
    Public ReadOnly Property Flowsheet As Object = New Flowsheet
    Public ReadOnly Property Properties As New Properties
End Class

''' <summary>
''' The simulation's component lists, each a name and the names of its components.
''' </summary>
Public Class Properties
    Private ReadOnly Lists As New Dictionary(Of String, ComponentList)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The host side's way to define a component list.
    ''' </summary>
    Public Sub AddComponentList(ByVal name As String, ByVal ParamArray components As String())
        Lists(name) = New ComponentList(components)
    End Sub

    Public Function ComponentListNames() As String()
        Return Lists.Keys.ToArray()
    End Function

    Public Function ComponentList(ByVal name As String) As ComponentList
        Return Lists(name)
    End Function
End Class

Public Class ComponentList
    Private ReadOnly Names As String()

    Public Sub New(ByVal names As String())
        Me.Names = names
    End Sub

    Public Function Components() As String()
        Return Names
    End Function
End Class

Public Class Flowsheet
    Inherits DynamicObject

    Public ReadOnly Property StructureContainers As New List(Of StructureContainer)

    Public Sub AddStructureContainer(ByVal name As String)
        StructureContainers.Add(New StructureContainer(name))
    End Sub

    Public Function Resolve(ByVal name As String) As StructureContainer
        Return StructureContainers.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        result = Resolve(binder.Name)
        Return result IsNot Nothing
    End Function
End Class

Public Class StructureContainer
    Public ReadOnly Property Name As String
    Public ReadOnly Property Structures As New List(Of Variable)

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    Public Function AddStructure(ByVal typeName As String, ByVal name As String) As Variable
        Dim added As New Variable(name, typeName)
        Structures.Add(added)
        Return added
    End Function

    Public Sub RemoveStructure(ByVal name As String)
        Structures.Remove(Resolve(name))
    End Sub

    Public Function Resolve(ByVal name As String) As Variable
        Return Structures.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

''' <summary>
''' A structure, a block or a variable of one: it keeps the value and units assigned to it, and
''' holds whatever members (Status, RxnParam ...) and elements (ActiveCls(1), CStoich(phase,
''' component)) the code names, each a Variable made when first reached. Names are case-insensitive.
''' </summary>
Public Class Variable
    Inherits DynamicObject

    ' The variables that the host declares as string sets.
    Private Shared ReadOnly SetNames As New HashSet(Of String)(
        {"Reactants", "Products", "RxnComps", "ActiveComps", "ActiveCompsRev", "ActiveRxn"}, StringComparer.OrdinalIgnoreCase)

    Private ReadOnly Members As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Elements As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Name As String
    Public ReadOnly Property TypeName As String
    Public Property Value As Object
    Public Property Units As Object

    Public Sub New(ByVal name As String, Optional ByVal typeName As String = "")
        Me.Name = name
        Me.TypeName = typeName
        If SetNames.Contains(name) Then Value = New StringSet
    End Sub

    Public Function NewStringSet() As StringSet
        Return New StringSet
    End Function

    Private Function Member(ByVal memberName As String) As Variable
        If Not Members.ContainsKey(memberName) Then Members(memberName) = New Variable(memberName)
        Return Members(memberName)
    End Function

    Private Shared Function Key(ByVal indexes As Object()) As String
        Return String.Join(vbTab, indexes)
    End Function

    Private Function Element(ByVal indexes As Object()) As Object
        If Not Elements.ContainsKey(Key(indexes)) Then Elements(Key(indexes)) = New Variable(Name)
        Return Elements(Key(indexes))
    End Function

    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        result = Member(binder.Name)
        Return True
    End Function

    Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args As Object(), ByRef result As Object) As Boolean
        result = If(args.Length = 0, Member(binder.Name), Member(binder.Name).Element(args))
        Return True
    End Function

    Public Overrides Function TryGetIndex(ByVal binder As GetIndexBinder, ByVal indexes As Object(), ByRef result As Object) As Boolean
        result = Element(indexes)
        Return True
    End Function

    Public Overrides Function TrySetIndex(ByVal binder As SetIndexBinder, ByVal indexes As Object(), ByVal value As Object) As Boolean
        Elements(Key(indexes)) = value
        Return True
    End Function
End Class

''' <summary>
''' A set of strings in the order they were added; a value added twice is held once.
''' </summary>
Public Class StringSet
    Implements IEnumerable(Of String)

    Private ReadOnly Values As New List(Of String)

    Public Sub AddValues(ByVal value As String)
        If Not Values.Contains(value) Then Values.Add(value)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
        Return Values.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
