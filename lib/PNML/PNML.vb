' Namespace PNML: the object model of Petri nets (objects, net elements, nets, documents,
' selections, edit state, roles) and the visitor base used by the drawing code.
' Nodes keep their centre and size; arcs keep their ends, type, weights and bend points; a net keeps
' its nodes and stored arcs in order. Virtual page-place arcs are computed from the reference places
' inside page subnets. Every derived fact (arcs of a node, pre-/postsets, emitters, ...) is computed.
Imports PNML.Collections

Namespace PNML

    ''' <summary>Callback to the host: the net with this id now has this name (also sent on plain selection).</summary>
    Public Delegate Sub IDNamer(ByVal id As String, ByVal name As String)

#Region "Objects"

    ''' <summary>Anything with an identity and a name inside a document.</summary>
    Public Interface IPNMLObject
        ''' <summary>Identifier, e.g. "p1".</summary>
        ReadOnly Property Id As String
        ''' <summary>User-visible name, e.g. "P1"; settable (renaming).</summary>
        Property Name As String
        ''' <summary>The document that owns this object (a document is its own).</summary>
        ReadOnly Property Document As PNMLDocument
    End Interface

    ''' <summary>Id and name of an object; a page node and its subnet share one label.</summary>
    Friend Class PNMLLabel
        Friend Id As String = ""
        Friend Name As String = ""
    End Class

    ''' <summary>Base class of every model object.</summary>
    Public MustInherit Class PNMLObject
        Implements IPNMLObject

        Friend _label As New PNMLLabel
        ''' <summary>The document of a role or of a detached net (a cloned subnet).</summary>
        Friend _doc As PNMLDocument

        Public ReadOnly Property Id As String Implements IPNMLObject.Id
            Get
                Return _label.Id
            End Get
        End Property

        Friend Sub SetId(ByVal id As String)
            _label.Id = id
        End Sub

        Public Property Name As String Implements IPNMLObject.Name
            Get
                Return _label.Name
            End Get
            Set(ByVal value As String)
                _label.Name = value
            End Set
        End Property

        Public ReadOnly Property Document As PNMLDocument Implements IPNMLObject.Document
            Get
                Return GetDocument()
            End Get
        End Property

        Friend Overridable Function GetDocument() As PNMLDocument
            Return _doc
        End Function
    End Class

    ''' <summary>Abstract visitor over net elements; PNMLNetElement.Accept dispatches to the matching visitX.</summary>
    Public MustInherit Class visitEPNML
        Public MustOverride Sub visitNet(ByVal net As PNMLNet)
        Public MustOverride Sub visitRole(ByVal role As PNMLRole)
        Public MustOverride Sub visitComment(ByVal comment As PNMLComment)
        Public MustOverride Sub visitInPage(ByVal inPage As PNMLInPage)
        ''' <summary>Called for every arc kind (trans-place, page-place, ...).</summary>
        Public MustOverride Sub visitArc(ByVal arc As PNMLArc)
        Public MustOverride Sub visitPlace(ByVal place As PNMLPlace)
        Public MustOverride Sub visitReferencePlace(ByVal refPlace As PNMLReferencePlace)
        Public MustOverride Sub visitTransition(ByVal trans As PNMLTransition)
        Public MustOverride Sub visitPage(ByVal page As PNMLPage)
    End Class

#End Region

#Region "Net elements"

    ''' <summary>A node or an arc of a net.</summary>
    Public MustInherit Class PNMLNetElement
        Inherits PNMLObject

        Friend _container As PNMLNet

        ''' <summary>Double dispatch: place -> visitPlace, reference place -> visitReferencePlace, transition -> visitTransition,
        ''' page -> visitPage, comment -> visitComment, in-page -> visitInPage, any arc -> visitArc.</summary>
        Public Overridable Sub Accept(ByVal visitor As visitEPNML)
            If TypeOf Me Is PNMLPlace Then
                visitor.visitPlace(DirectCast(Me, PNMLPlace))
            ElseIf TypeOf Me Is PNMLReferencePlace Then
                visitor.visitReferencePlace(DirectCast(Me, PNMLReferencePlace))
            ElseIf TypeOf Me Is PNMLTransition Then
                visitor.visitTransition(DirectCast(Me, PNMLTransition))
            ElseIf TypeOf Me Is PNMLPage Then
                visitor.visitPage(DirectCast(Me, PNMLPage))
            ElseIf TypeOf Me Is PNMLComment Then
                visitor.visitComment(DirectCast(Me, PNMLComment))
            ElseIf TypeOf Me Is PNMLInPage Then
                visitor.visitInPage(DirectCast(Me, PNMLInPage))
            Else
                visitor.visitArc(DirectCast(Me, PNMLArc))
            End If
        End Sub

        ''' <summary>The net that holds this element (callers cast it to PNMLNet).</summary>
        Public ReadOnly Property Container As IPNMLNet
            Get
                Return _container
            End Get
        End Property

        Friend Overrides Function GetDocument() As PNMLDocument
            If _container Is Nothing Then Return _doc
            Return _container.Document
        End Function

        ''' <summary>A copy outside any net, with its own label (page subnets and arc ends are set by the caller).</summary>
        Friend Overridable Function Copy() As PNMLNetElement
            Dim c As PNMLNetElement = DirectCast(MemberwiseClone(), PNMLNetElement)
            c._label = New PNMLLabel With {.Id = Id, .Name = Name}
            c._container = Nothing
            Return c
        End Function
    End Class

    ''' <summary>A node: place, reference place, transition, page, comment or in-page.</summary>
    Public MustInherit Class PNMLNode
        Inherits PNMLNetElement

        Friend _center As Point
        Friend _size As Size

        Friend Sub New(ByVal id As String, ByVal name As String, ByVal defaultSize As Size)
            _label.Id = id
            _label.Name = name
            _size = defaultSize
        End Sub

        Public ReadOnly Property Left As Integer
            Get
                Return _center.X - _size.Width \ 2
            End Get
        End Property
        Public ReadOnly Property Top As Integer
            Get
                Return _center.Y - _size.Height \ 2
            End Get
        End Property
        Public ReadOnly Property Right As Integer
            Get
                Return Left + _size.Width
            End Get
        End Property
        Public ReadOnly Property Bottom As Integer
            Get
                Return Top + _size.Height
            End Get
        End Property
        Public ReadOnly Property Width As Integer
            Get
                Return _size.Width
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return _size.Height
            End Get
        End Property
        ''' <summary>Centre x.</summary>
        Public ReadOnly Property cX As Integer
            Get
                Return _center.X
            End Get
        End Property
        ''' <summary>Centre y.</summary>
        Public ReadOnly Property cY As Integer
            Get
                Return _center.Y
            End Get
        End Property
        Public Property Center As Point
            Get
                Return _center
            End Get
            Friend Set(ByVal value As Point)
                _center = value
            End Set
        End Property
        ''' <summary>Width x Height.</summary>
        Public Property Dimension As Size
            Get
                Return _size
            End Get
            Friend Set(ByVal value As Size)
                _size = value
            End Set
        End Property
        Public ReadOnly Property Bounds As Rectangle
            Get
                Return New Rectangle(Left, Top, Width, Height)
            End Get
        End Property
        ''' <summary>Hollow nodes (comments, in-pages) are hit only near their outline.</summary>
        Public ReadOnly Property IsHollow As Boolean
            Get
                Return TypeOf Me Is PNMLComment OrElse TypeOf Me Is PNMLInPage
            End Get
        End Property
        ''' <summary>Incoming arcs, virtual arcs included.</summary>
        Public ReadOnly Property InputArcsWithVirtual As IPNMLArcsRO
            Get
                Return New PNMLArcs(ArcsWithVirtual().Where(Function(a) a._target Is Me))
            End Get
        End Property
        ''' <summary>Outgoing arcs, virtual arcs included.</summary>
        Public ReadOnly Property OutputArcsWithVirtual As IPNMLArcsRO
            Get
                Return New PNMLArcs(ArcsWithVirtual().Where(Function(a) a._source Is Me))
            End Get
        End Property
        ''' <summary>All arcs touching the node, virtual arcs included.</summary>
        Public ReadOnly Property ConnectingArcsWithVirtual As IPNMLArcsRO
            Get
                Return New PNMLArcs(ArcsWithVirtual())
            End Get
        End Property

        ''' <summary>The stored arcs of the container that touch this node.</summary>
        Friend Function StoredArcs() As List(Of PNMLArc)
            If _container Is Nothing Then Return New List(Of PNMLArc)
            Return _container.ArcList.Where(Function(a) a.Touches(Me)).ToList()
        End Function

        Private Function ArcsWithVirtual() As List(Of PNMLArc)
            If _container Is Nothing Then Return New List(Of PNMLArc)
            Return _container.ArcsWithVirtual().Where(Function(a) a.Touches(Me)).ToList()
        End Function
    End Class

    ''' <summary>Common base of places and reference places.</summary>
    Public MustInherit Class PNMLRefOrPlace
        Inherits PNMLNode

        Friend _myPlace As PNMLPlace

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name, New Size(30, 30))
        End Sub

        ''' <summary>The place itself, or the place a reference place stands for.</summary>
        Public Property MyPlace As PNMLPlace
            Get
                If TypeOf Me Is PNMLPlace Then Return DirectCast(Me, PNMLPlace)
                Return _myPlace
            End Get
            Friend Set(ByVal value As PNMLPlace)
                _myPlace = value
            End Set
        End Property
        ''' <summary>Kind of arc a reference place stands for: "inhibitor", "reset", "inflow", "outflow", "biflow", "" ...</summary>
        Public ReadOnly Property ArcType As String
            Get
                Dim first As PNMLArc = StoredArcs().FirstOrDefault()
                If first Is Nothing Then Return ""
                Return first.FullType
            End Get
        End Property
        ''' <summary>Arcs touching the place including those on its reference places.</summary>
        Public ReadOnly Property ConnectingArcsInclRefs As IPNMLArcsRO
            Get
                Dim result As List(Of PNMLArc) = StoredArcs()
                If Document IsNot Nothing Then
                    For Each net As PNMLNet In Document.AllNetList()
                        For Each r As PNMLReferencePlace In net.NodeList.OfType(Of PNMLReferencePlace)()
                            If r.MyPlace Is Me Then result.AddRange(r.StoredArcs())
                        Next
                    Next
                End If
                Return New PNMLArcs(result)
            End Get
        End Property
    End Class

    Public Class PNMLPlace
        Inherits PNMLRefOrPlace

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name)
        End Sub

        Public Property IsCaseSensitive As Boolean
            Get
                Return _isCaseSensitive
            End Get
            Friend Set(ByVal value As Boolean)
                _isCaseSensitive = value
            End Set
        End Property
        Private _isCaseSensitive As Boolean
        ''' <summary>Store place (drawn as a cylinder, hidden in UML).</summary>
        Public Property IsStore As Boolean
            Get
                Return _isStore
            End Get
            Friend Set(ByVal value As Boolean)
                _isStore = value
            End Set
        End Property
        Private _isStore As Boolean
        ''' <summary>Transitions with an arc into the place.</summary>
        Public ReadOnly Property Preset As IPNMLTransitionsRO
            Get
                Return Neighbours(True)
            End Get
        End Property
        ''' <summary>Transitions with an arc out of the place.</summary>
        Public ReadOnly Property Postset As IPNMLTransitionsRO
            Get
                Return Neighbours(False)
            End Get
        End Property
        ''' <summary>The place this one is the capacity place of; Nothing otherwise.</summary>
        Public Property CapacityFor As PNMLPlace
            Get
                Return _capacityFor
            End Get
            Friend Set(ByVal value As PNMLPlace)
                _capacityFor = value
            End Set
        End Property
        Friend _capacityFor As PNMLPlace
        ''' <summary>Tokens at the start of the game.</summary>
        Friend Property InitialMarking As Integer
        ''' <summary>Tokens (cases) currently in the place.</summary>
        Public ReadOnly Property Marking As IPNMLPlaceMarkingRO
            Get
                Return Document.GameState.MarkingOf(Me)
            End Get
        End Property

        Private Function Neighbours(ByVal into As Boolean) As IPNMLTransitionsRO
            Dim result As New PNMLTransitions(New PNMLTransition() {})
            For Each a As PNMLArc In ConnectingArcsInclRefs
                Dim t As PNMLTransition = TryCast(If(into, a._source, a._target), PNMLTransition)
                If t IsNot Nothing AndAlso Not result.Items.Contains(t) Then result.Add(t)
            Next
            Return result
        End Function
    End Class

    Public Class PNMLReferencePlace
        Inherits PNMLRefOrPlace

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name)
        End Sub

        ''' <summary>The arc this reference place is tied to: the page-place arc in the net holding its page when
        ''' there is one (the player moves there: "select the container page"), else its first own arc.</summary>
        Public ReadOnly Property Arc As PNMLArc
            Get
                If _container IsNot Nothing AndAlso _container._page IsNot Nothing AndAlso _container._page._container IsNot Nothing Then
                    Dim tie As PNMLArc = _container._page._container.VirtualArcs().FirstOrDefault(Function(a) DirectCast(a, PNMLPagePlaceArc).Pin Is Me)
                    If tie IsNot Nothing Then Return tie
                End If
                Return StoredArcs().FirstOrDefault()
            End Get
        End Property
    End Class

    ''' <summary>Common base of transitions and pages.</summary>
    Public MustInherit Class PNMLProcess
        Inherits PNMLNode

        Friend Sub New(ByVal id As String, ByVal name As String, ByVal defaultSize As Size)
            MyBase.New(id, name, defaultSize)
        End Sub
    End Class

    Public Class PNMLTransition
        Inherits PNMLProcess

        Private _roles As New PNMLs(Of PNMLRole)
        Private _isXor As Boolean

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name, New Size(40, 30))
        End Sub

        ''' <summary>XOR (decision) transition.</summary>
        Public Property IsXor As Boolean
            Get
                Return _isXor
            End Get
            Friend Set(ByVal value As Boolean)
                _isXor = value
            End Set
        End Property
        ''' <summary>Duration of a firing (time units); 0 when untimed.</summary>
        Friend Property Duration As Double
        ''' <summary>Mixed-case XOR.</summary>
        Public Function IsMixedCase() As Boolean
            Dim inputs As IEnumerable(Of PNMLPlace) = StoredArcs().Where(Function(a) a._target Is Me AndAlso TypeOf a._source Is PNMLRefOrPlace) _
                .Select(Function(a) DirectCast(a._source, PNMLRefOrPlace).MyPlace)
            Return inputs.Any(Function(p) p.IsCaseSensitive) AndAlso inputs.Any(Function(p) Not p.IsCaseSensitive)
        End Function
        ''' <summary>Emitter: creates cases.</summary>
        Public ReadOnly Property IsEmitter As Boolean
            Get
                Return Not StoredArcs().Any(Function(a) a.NrTokensConsumed > 0)
            End Get
        End Property
        ''' <summary>Collector: ends cases.</summary>
        Public ReadOnly Property IsCollector As Boolean
            Get
                Return Not StoredArcs().Any(Function(a) a.NrTokensProduced > 0)
            End Get
        End Property
        Public ReadOnly Property IsTimed As Boolean
            Get
                Return Duration > 0
            End Get
        End Property
        ''' <summary>Roles allowed to execute the transition; empty means role-less.</summary>
        Public ReadOnly Property PossibleRoles As IPNMLsRO(Of PNMLRole)
            Get
                Return _roles
            End Get
        End Property

        Friend Sub AddRole(ByVal role As PNMLRole)
            _roles.Add(role)
        End Sub

        Friend Overrides Function Copy() As PNMLNetElement
            Dim c As PNMLTransition = DirectCast(MyBase.Copy(), PNMLTransition)
            c._roles = New PNMLs(Of PNMLRole)(_roles)
            Return c
        End Function

        ''' <summary>Points the roles at their copies.</summary>
        Friend Sub MapRoles(ByVal map As Dictionary(Of PNMLObject, PNMLObject))
            _roles = New PNMLs(Of PNMLRole)(_roles.Select(Function(r) DirectCast(PNMLNet.Mapped(map, r), PNMLRole)))
        End Sub
    End Class

    ''' <summary>A page node: stands for a subnet.</summary>
    Public Class PNMLPage
        Inherits PNMLProcess
        Implements IPNMLSubnetContainer

        Friend _net As PNMLNet
        Private _isPlaceXor As Boolean

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name, New Size(50, 40))
            MakeSubnet()
        End Sub

        Private Sub MakeSubnet()
            _net = New PNMLNet()
            _net._label = _label
            _net._page = Me
        End Sub

        ''' <summary>The page behaves as a place-XOR (drawn as a diamond).</summary>
        Public Property IsPlaceXor As Boolean
            Get
                Return _isPlaceXor
            End Get
            Friend Set(ByVal value As Boolean)
                _isPlaceXor = value
            End Set
        End Property
        ''' <summary>The subnet this page stands for (the "page net"); also IPNMLSubnetContainer.Subnet.</summary>
        Public ReadOnly Property net As IPNMLNet Implements IPNMLSubnetContainer.Subnet
            Get
                Return _net
            End Get
        End Property

        Friend Overrides Function Copy() As PNMLNetElement
            Dim c As PNMLPage = DirectCast(MyBase.Copy(), PNMLPage)
            c.MakeSubnet()
            Return c
        End Function
    End Class

    Public Class PNMLComment
        Inherits PNMLNode

        Private _description As String = ""

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name, New Size(100, 40))
        End Sub

        ''' <summary>Comment text.</summary>
        Public Property Description As String
            Get
                Return _description
            End Get
            Friend Set(ByVal value As String)
                _description = value
            End Set
        End Property
    End Class

    ''' <summary>A page drawn inline in its net, grouping nodes.</summary>
    Public Class PNMLInPage
        Inherits PNMLNode

        Friend Sub New(ByVal id As String, ByVal name As String)
            MyBase.New(id, name, New Size(200, 120))
        End Sub

        ''' <summary>The nodes grouped by this in-page: those of its net inside its bounds.</summary>
        Public ReadOnly Property Members As IPNMLSelectionRO
            Get
                Dim sel As New PNMLSelection(_container)
                For Each n As PNMLNode In _container.NodeList
                    If n IsNot Me AndAlso Bounds.Contains(n.Bounds) Then sel.Add(n)
                Next
                Return sel
            End Get
        End Property
    End Class

    Public MustInherit Class PNMLArc
        Inherits PNMLNetElement

        Friend _source As PNMLNode
        Friend _target As PNMLNode
        Friend _points As New List(Of Point)
        Private _fullType As String = ""
        Private _consumed As Integer
        Private _produced As Integer

        Friend Sub New(ByVal id As String, ByVal source As PNMLNode, ByVal target As PNMLNode)
            _label.Id = id
            _source = source
            _target = target
        End Sub

        Friend Function Touches(ByVal node As PNMLNode) As Boolean
            Return _source Is node OrElse _target Is node
        End Function

        ''' <summary>Arc type: "reset", "inhibitor", "biflow", "inflow", "outflow", ...</summary>
        Public Property FullType As String
            Get
                Return _fullType
            End Get
            Friend Set(ByVal value As String)
                _fullType = value
            End Set
        End Property
        Public Property NrTokensConsumed As Integer
            Get
                Return _consumed
            End Get
            Friend Set(ByVal value As Integer)
                _consumed = value
            End Set
        End Property
        Public Property NrTokensProduced As Integer
            Get
                Return _produced
            End Get
            Friend Set(ByVal value As Integer)
                _produced = value
            End Set
        End Property
        Public ReadOnly Property sourceNode As PNMLNode
            Get
                Return _source
            End Get
        End Property
        Public ReadOnly Property targetNode As PNMLNode
            Get
                Return _target
            End Get
        End Property
        ''' <summary>Point next to the source along the arc (first support point or the far end).</summary>
        Public ReadOnly Property SourceAdjacentPoint As Point
            Get
                If _points.Count = 0 Then Return _target.Center
                Return _points(0)
            End Get
        End Property
        ''' <summary>Point next to the target along the arc.</summary>
        Public ReadOnly Property TargetAdjacentPoint As Point
            Get
                If _points.Count = 0 Then Return _source.Center
                Return _points(_points.Count - 1)
            End Get
        End Property
        ''' <summary>Bend points, 1-based.</summary>
        Public ReadOnly Property SupportPoints As IPointsRO
            Get
                Return New PNMLPoints(_points)
            End Get
        End Property

        Friend Sub AddSupportPoint(ByVal p As Point)
            _points.Add(p)
        End Sub

        Friend Overrides Function Copy() As PNMLNetElement
            Dim c As PNMLArc = DirectCast(MyBase.Copy(), PNMLArc)
            c._points = New List(Of Point)(_points)
            Return c
        End Function
    End Class

    ''' <summary>An arc between a process (transition or page) and a place.</summary>
    Public MustInherit Class PNMLProcessPlaceArc
        Inherits PNMLArc

        Friend Sub New(ByVal id As String, ByVal source As PNMLNode, ByVal target As PNMLNode)
            MyBase.New(id, source, target)
        End Sub

        ''' <summary>The place end.</summary>
        Public ReadOnly Property placeNode As PNMLRefOrPlace
            Get
                Return If(TryCast(_source, PNMLRefOrPlace), TryCast(_target, PNMLRefOrPlace))
            End Get
        End Property
    End Class

    Public Class PNMLTransPlaceArc
        Inherits PNMLProcessPlaceArc

        Friend Sub New(ByVal id As String, ByVal source As PNMLNode, ByVal target As PNMLNode)
            MyBase.New(id, source, target)
        End Sub

        ''' <summary>The transition end.</summary>
        Public ReadOnly Property transNode As PNMLTransition
            Get
                Return If(TryCast(_source, PNMLTransition), TryCast(_target, PNMLTransition))
            End Get
        End Property
        Public Shared Function IsDirectedChannelType(ByVal fullType As String) As Boolean
            Return fullType = "inflow" OrElse fullType = "outflow" OrElse fullType = "biflow"
        End Function
        Public Shared Function IsStoreType(ByVal fullType As String) As Boolean
            Return fullType = "read" OrElse fullType = "write"
        End Function
    End Class

    ''' <summary>A computed (never stored) arc between a place of a net and a page node of that net, standing
    ''' for the arcs at a reference place (the pin) inside the page's subnet.</summary>
    Public Class PNMLPagePlaceArc
        Inherits PNMLProcessPlaceArc

        Private ReadOnly _pin As PNMLReferencePlace

        Friend Sub New(ByVal pin As PNMLReferencePlace)
            MyBase.New("virtual-" & pin.Id, Nothing, Nothing)
            _pin = pin
        End Sub

        ''' <summary>The place inside the page (subnet) the arc is bound to.</summary>
        Public ReadOnly Property Pin As PNMLNode
            Get
                Return _pin
            End Get
        End Property

        ''' <summary>Sets ends, direction, type and weights from the arcs at the pin.</summary>
        Friend Sub Refresh(ByVal net As PNMLNet, ByVal page As PNMLPage)
            Dim consumed As Boolean = False, produced As Boolean = False
            NrTokensConsumed = 0
            NrTokensProduced = 0
            For Each a As PNMLArc In _pin.StoredArcs()
                If a._source Is _pin OrElse a.NrTokensConsumed > 0 Then consumed = True
                If a.NrTokensProduced > 0 Then produced = True
                NrTokensConsumed += a.NrTokensConsumed
                NrTokensProduced += a.NrTokensProduced
            Next
            _container = net
            If produced AndAlso Not consumed Then
                _source = page : _target = _pin.MyPlace : FullType = "outflow"
            Else
                _source = _pin.MyPlace : _target = page
                FullType = If(consumed, If(produced, "biflow", "inflow"), "")
            End If
        End Sub
    End Class

#End Region

#Region "Nets and documents"

    ''' <summary>Holds a subnet: a port or a page.</summary>
    Public Interface IPNMLSubnetContainer
        ReadOnly Property Subnet As IPNMLNet
    End Interface

    ''' <summary>A net (document or subnet) as seen by the newer parts of the code.</summary>
    Public Interface IPNMLNet
        Inherits IPNMLObject
        ''' <summary>The whole content of the net as a selection.</summary>
        ReadOnly Property ContentAsSelection As IPNMLSelection
        ''' <summary>Direct subnet containers, ports first, then pages.</summary>
        ReadOnly Property PortsThenPages As IPNMLsRO(Of IPNMLSubnetContainer)
        ''' <summary>Nodes directly in this net.</summary>
        ReadOnly Property Nodes As IPNMLsRO(Of PNMLNode)
        ''' <summary>This net and all its subnets, recursively.</summary>
        Function AllNets() As IPNMLNetsCountableRO
    End Interface

    Public Class PNMLNet
        Inherits PNMLObject
        Implements IPNMLNet

        ''' <summary>The page node whose subnet this is; Nothing for a document.</summary>
        Friend _page As PNMLPage
        ''' <summary>The nodes in order.</summary>
        Friend ReadOnly NodeList As New List(Of PNMLNode)
        ''' <summary>The stored arcs in order (never virtual ones).</summary>
        Friend ReadOnly ArcList As New List(Of PNMLArc)
        ''' <summary>Virtual arcs by pin, so that an arc keeps its identity between calls.</summary>
        Private ReadOnly _virtual As New Dictionary(Of PNMLReferencePlace, PNMLPagePlaceArc)

        Friend Sub AddNode(ByVal node As PNMLNode)
            NodeList.Add(node)
            node._container = Me
        End Sub

        Friend Sub AddArc(ByVal arc As PNMLArc)
            ArcList.Add(arc)
            arc._container = Me
        End Sub

        Friend Overrides Function GetDocument() As PNMLDocument
            If _page Is Nothing Then Return _doc
            Return _page.Document
        End Function

        ''' <summary>For each page node and each reference place directly in its subnet that stands for a place of
        ''' this net: one page-place arc.</summary>
        Friend Function VirtualArcs() As List(Of PNMLArc)
            Dim result As New List(Of PNMLArc)
            For Each g As PNMLPage In NodeList.OfType(Of PNMLPage)()
                For Each r As PNMLReferencePlace In g._net.NodeList.OfType(Of PNMLReferencePlace)()
                    If r.MyPlace Is Nothing OrElse r.MyPlace._container IsNot Me Then Continue For
                    Dim arc As PNMLPagePlaceArc = Nothing
                    If Not _virtual.TryGetValue(r, arc) Then
                        arc = New PNMLPagePlaceArc(r)
                        _virtual(r) = arc
                    End If
                    arc.Refresh(Me, g)
                    result.Add(arc)
                Next
            Next
            Return result
        End Function

        Friend Function ArcsWithVirtual() As List(Of PNMLArc)
            Dim result As New List(Of PNMLArc)(ArcList)
            result.AddRange(VirtualArcs())
            Return result
        End Function

        ''' <summary>This net, then every subnet depth first, pages in their order.</summary>
        Friend Function AllNetList() As List(Of PNMLNet)
            Dim result As New List(Of PNMLNet) From {Me}
            For Each g As PNMLPage In NodeList.OfType(Of PNMLPage)()
                result.AddRange(g._net.AllNetList())
            Next
            Return result
        End Function

        Public ReadOnly Property ContentAsSelection As IPNMLSelection Implements IPNMLNet.ContentAsSelection
            Get
                Dim sel As New PNMLSelection(Me)
                For Each n As PNMLNode In NodeList
                    sel.Add(n)
                Next
                For Each a As PNMLArc In ArcList
                    sel.Add(a)
                Next
                Return sel
            End Get
        End Property
        Public ReadOnly Property PortsThenPages As IPNMLsRO(Of IPNMLSubnetContainer) Implements IPNMLNet.PortsThenPages
            Get
                Return New PNMLs(Of IPNMLSubnetContainer)(NodeList.OfType(Of PNMLPage)())
            End Get
        End Property
        Public ReadOnly Property Nodes As IPNMLsRO(Of PNMLNode) Implements IPNMLNet.Nodes
            Get
                Return New PNMLs(Of PNMLNode)(NodeList)
            End Get
        End Property
        Public Function AllNets() As IPNMLNetsCountableRO Implements IPNMLNet.AllNets
            Return New PNMLNetList(AllNetList())
        End Function
        ''' <summary>No elements.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return NodeList.Count = 0 AndAlso ArcList.Count = 0
            End Get
        End Property
        ''' <summary>Deep copy; on a document it returns a PNMLDocument. A copied subnet keeps the document of the
        ''' original (so that its places show their markings) but belongs to no page.</summary>
        Public Overridable Function Clone() As PNMLNet
            Dim copy As New PNMLNet()
            copy._label = New PNMLLabel With {.Id = Id, .Name = Name}
            copy._doc = Document
            CopyContent(NodeList, ArcList, copy, New Dictionary(Of PNMLObject, PNMLObject))
            Return copy
        End Function
        ''' <summary>Transitions directly in this net.</summary>
        Public ReadOnly Property trans As IPNMLTransitionsRO
            Get
                Return New PNMLTransitions(NodeList.OfType(Of PNMLTransition)())
            End Get
        End Property
        ''' <summary>Page nodes directly in this net.</summary>
        Public ReadOnly Property page As IPNMLsRO(Of PNMLPage)
            Get
                Return New PNMLs(Of PNMLPage)(NodeList.OfType(Of PNMLPage)())
            End Get
        End Property
        ''' <summary>All nodes, then all arcs including virtual ones.</summary>
        Public ReadOnly Property NodesThenArcsWithVirtual As IPNMLNetElementEnumerable
            Get
                Dim result As New PNMLNetElements()
                For Each e As PNMLNetElement In NodeList.Cast(Of PNMLNetElement)().Concat(ArcsWithVirtual())
                    result.Add(e)
                Next
                Return result
            End Get
        End Property

        ''' <summary>Copies the nodes (pages with their subnets) and the arcs into target, recording each copy in
        ''' map, then points reference places, capacity places and roles at their copies where there are any.</summary>
        Friend Shared Sub CopyContent(ByVal nodes As IEnumerable(Of PNMLNode), ByVal arcs As IEnumerable(Of PNMLArc),
                                      ByVal target As PNMLNet, ByVal map As Dictionary(Of PNMLObject, PNMLObject))
            CopyElements(nodes, arcs, target, map)
            For Each c As PNMLObject In map.Values
                If TypeOf c Is PNMLReferencePlace Then
                    Dim r As PNMLReferencePlace = DirectCast(c, PNMLReferencePlace)
                    r._myPlace = DirectCast(Mapped(map, r._myPlace), PNMLPlace)
                ElseIf TypeOf c Is PNMLPlace Then
                    Dim p As PNMLPlace = DirectCast(c, PNMLPlace)
                    p._capacityFor = DirectCast(Mapped(map, p._capacityFor), PNMLPlace)
                ElseIf TypeOf c Is PNMLTransition Then
                    DirectCast(c, PNMLTransition).MapRoles(map)
                End If
            Next
        End Sub

        Private Shared Sub CopyElements(ByVal nodes As IEnumerable(Of PNMLNode), ByVal arcs As IEnumerable(Of PNMLArc),
                                        ByVal target As PNMLNet, ByVal map As Dictionary(Of PNMLObject, PNMLObject))
            For Each n As PNMLNode In nodes
                Dim c As PNMLNode = DirectCast(n.Copy(), PNMLNode)
                map(n) = c
                target.AddNode(c)
                If TypeOf n Is PNMLPage Then
                    Dim subnet As PNMLNet = DirectCast(n, PNMLPage)._net
                    CopyElements(subnet.NodeList, subnet.ArcList, DirectCast(c, PNMLPage)._net, map)
                End If
            Next
            For Each a As PNMLArc In arcs
                Dim c As PNMLArc = DirectCast(a.Copy(), PNMLArc)
                c._source = DirectCast(map(a._source), PNMLNode)
                c._target = DirectCast(map(a._target), PNMLNode)
                map(a) = c
                target.AddArc(c)
            Next
        End Sub

        ''' <summary>The copy of obj when there is one, else obj.</summary>
        Friend Shared Function Mapped(ByVal map As Dictionary(Of PNMLObject, PNMLObject), ByVal obj As PNMLObject) As PNMLObject
            If obj IsNot Nothing AndAlso map.ContainsKey(obj) Then Return map(obj)
            Return obj
        End Function
    End Class

    ''' <summary>The root net of a file, with file path, game state and document-wide queries.</summary>
    Public Class PNMLDocument
        Inherits PNMLNet

        Friend _state As PNMLTokenGame.PNMLGameState
        Private ReadOnly _roles As New PNMLRoles

        ''' <summary>Empty document.</summary>
        Public Sub New()
            FilePath = ""
        End Sub
        ''' <summary>File the document was read from or saved to; "" for a new document.</summary>
        Public Property FilePath As String
        ''' <summary>The roles of the document in order.</summary>
        Friend ReadOnly Property Roles As PNMLRoles
            Get
                Return _roles
            End Get
        End Property

        Friend Overrides Function GetDocument() As PNMLDocument
            Return Me
        End Function

        ''' <summary>Moves all coordinates so that the diagram's left-top is at (0,0).</summary>
        Public Sub ShiftOriginsToLeftTop()
            Dim box As Rectangle = ContentAsSelection.BoundingBox
            Shift(-box.Left, -box.Top)
        End Sub
        ''' <summary>Moves a pasted net back around the centre.</summary>
        Public Sub ShiftOriginsToCenter()
            Dim box As Rectangle = ContentAsSelection.BoundingBox
            Shift(-(box.Left + box.Width \ 2), -(box.Top + box.Height \ 2))
        End Sub

        ''' <summary>Moves every node and support point of every net of the document.</summary>
        Private Sub Shift(ByVal dx As Integer, ByVal dy As Integer)
            For Each net As PNMLNet In AllNetList()
                For Each n As PNMLNode In net.NodeList
                    n._center.Offset(dx, dy)
                Next
                For Each a As PNMLArc In net.ArcList
                    For i As Integer = 0 To a._points.Count - 1
                        a._points(i) = New Point(a._points(i).X + dx, a._points(i).Y + dy)
                    Next
                Next
            Next
        End Sub
        ''' <summary>The (sub)net with this id; Nothing if unknown.</summary>
        Public Function NetByID(ByVal id As String) As PNMLNet
            Return AllNetList().FirstOrDefault(Function(n) n.Id = id)
        End Function
        ''' <summary>Node, arc, subnet or role with this id anywhere in the document; Nothing if none.</summary>
        Friend Function FindById(ByVal id As String) As PNMLObject
            For Each net As PNMLNet In AllNetList()
                For Each e As PNMLNetElement In net.NodeList.Cast(Of PNMLNetElement)().Concat(net.ArcList)
                    If e.Id = id Then Return e
                Next
            Next
            Return If(CType(NetByID(id), PNMLObject), _roles.FirstOrDefault(Function(r) r.Id = id))
        End Function
        ''' <summary>Every transition of every net of the document.</summary>
        Public ReadOnly Property AllTransitions As IPNMLTransitionsRO
            Get
                Return New PNMLTransitions(AllNetList().SelectMany(Function(n) n.NodeList.OfType(Of PNMLTransition)()))
            End Get
        End Property
        ''' <summary>Document-level flag: some place of the document is case-sensitive.</summary>
        Public ReadOnly Property IsCaseSensitive As Boolean
            Get
                Return AllNetList().Any(Function(n) n.NodeList.OfType(Of PNMLPlace)().Any(Function(p) p.IsCaseSensitive))
            End Get
        End Property
        ''' <summary>Live token-game state of the document (built from the initial markings when first asked).</summary>
        Public ReadOnly Property GameState As PNMLTokenGame.PNMLGameState
            Get
                If _state Is Nothing Then _state = New PNMLTokenGame.PNMLGameState(Me)
                Return _state
            End Get
        End Property
        ''' <summary>Copies the roles into this document, recording each copy in map.</summary>
        Friend Sub CopyRoles(ByVal from As PNMLDocument, ByVal map As Dictionary(Of PNMLObject, PNMLObject))
            For Each r As PNMLRole In from._roles
                Dim c As New PNMLRole(r.Id, r.Name) With {.Actors = r.Actors}
                _roles.Add(c)
                map(r) = c
            Next
        End Sub

        ''' <summary>Deep copy, roles, file path and game state included.</summary>
        Public Overrides Function Clone() As PNMLNet
            Dim copy As New PNMLDocument() With {.Name = Name, .FilePath = FilePath}
            copy.SetId(Id)
            Dim map As New Dictionary(Of PNMLObject, PNMLObject)
            copy.CopyRoles(Me, map)
            CopyContent(NodeList, ArcList, copy, map)
            copy._state = GameState.CopyFor(copy)
            Return copy
        End Function
    End Class

#End Region

#Region "Selections and edit state"

    ''' <summary>Read-only view of a set of elements of one net.</summary>
    Public Interface IPNMLSelectionRO
        ''' <summary>The net that holds the selected elements.</summary>
        ReadOnly Property Net As PNMLNet
        ''' <summary>The selected elements as a separate new document.</summary>
        ReadOnly Property AsDocument As PNMLDocument
        ''' <summary>Bounds of the selected elements; may be empty.</summary>
        ReadOnly Property BoundingBox As Rectangle
        ''' <summary>BoundingBox plus a margin.</summary>
        Function BoundingBoxMargined() As Rectangle
        ''' <summary>Selected nodes first, then arcs including virtual ones.</summary>
        ReadOnly Property NodesThenArcsWithVirtual As IPNMLNetElementEnumerable
        ''' <summary>Set difference: this selection minus other.</summary>
        Function Except(ByVal other As IPNMLSelectionRO) As IPNMLSelectionRO
        ''' <summary>Selected nodes.</summary>
        ReadOnly Property Nodes As IPNMLsRO(Of PNMLNode)
        ''' <summary>Selected arcs.</summary>
        ReadOnly Property Arcs As IPNMLArcsRO
        Function Contains(ByVal node As PNMLNode) As Boolean
        ''' <summary>The selection closed with all arcs that touch its nodes.</summary>
        ReadOnly Property Contour As IPNMLSelectionRO
    End Interface

    ''' <summary>Modifiable selection.</summary>
    Public Interface IPNMLSelection
        Inherits IPNMLSelectionRO
        ReadOnly Property IsEmpty As Boolean
        Sub Clear()
        Sub Add(ByVal elem As PNMLNetElement)
    End Interface

    Public Class PNMLSelection
        Implements IPNMLSelection

        Private ReadOnly _net As PNMLNet
        Private ReadOnly _items As New List(Of PNMLNetElement)

        ''' <summary>Empty selection in the given net.</summary>
        Public Sub New(ByVal net As PNMLNet)
            _net = net
        End Sub

        Private Function NodeList() As List(Of PNMLNode)
            Return _items.OfType(Of PNMLNode)().ToList()
        End Function

        Public ReadOnly Property Net As PNMLNet Implements IPNMLSelectionRO.Net
            Get
                Return _net
            End Get
        End Property
        ''' <summary>A new document with copies of the selected nodes and of the stored arcs between them (and
        ''' copies of the roles of the selection's document).</summary>
        Public ReadOnly Property AsDocument As PNMLDocument Implements IPNMLSelectionRO.AsDocument
            Get
                Dim doc As New PNMLDocument() With {.Name = _net.Name}
                doc.SetId(_net.Id)
                Dim map As New Dictionary(Of PNMLObject, PNMLObject)
                If _net.Document IsNot Nothing Then doc.CopyRoles(_net.Document, map)
                Dim nodes As List(Of PNMLNode) = NodeList()
                PNMLNet.CopyContent(nodes, _net.ArcList.Where(Function(a) nodes.Contains(a._source) AndAlso nodes.Contains(a._target)), doc, map)
                Return doc
            End Get
        End Property
        ''' <summary>Union of the node bounds and the support points of the selected arcs; empty when nothing is.</summary>
        Public ReadOnly Property BoundingBox As Rectangle Implements IPNMLSelectionRO.BoundingBox
            Get
                Dim boxes As New List(Of Rectangle)
                For Each e As PNMLNetElement In _items
                    If TypeOf e Is PNMLNode Then
                        boxes.Add(DirectCast(e, PNMLNode).Bounds)
                    Else
                        boxes.AddRange(DirectCast(e, PNMLArc)._points.Select(Function(p) New Rectangle(p, Size.Empty)))
                    End If
                Next
                If boxes.Count = 0 Then Return Rectangle.Empty
                Return boxes.Aggregate(Function(a, b) Rectangle.Union(a, b))
            End Get
        End Property
        ''' <summary>BoundingBox grown by 20 on each side; empty stays empty.</summary>
        Public Function BoundingBoxMargined() As Rectangle Implements IPNMLSelectionRO.BoundingBoxMargined
            Dim box As Rectangle = BoundingBox
            If Not box.IsEmpty Then box.Inflate(20, 20)
            Return box
        End Function
        ''' <summary>Its nodes, then its arcs, then the virtual arcs of the net both of whose ends it holds.</summary>
        Public ReadOnly Property NodesThenArcsWithVirtual As IPNMLNetElementEnumerable Implements IPNMLSelectionRO.NodesThenArcsWithVirtual
            Get
                Dim result As New PNMLNetElements()
                For Each e As PNMLNetElement In NodeList().Cast(Of PNMLNetElement)().Concat(_items.OfType(Of PNMLArc)())
                    result.Add(e)
                Next
                If _net IsNot Nothing Then
                    For Each a As PNMLArc In _net.VirtualArcs()
                        If _items.Contains(a._source) AndAlso _items.Contains(a._target) AndAlso Not _items.Contains(a) Then result.Add(a)
                    Next
                End If
                Return result
            End Get
        End Property
        Public Function Except(ByVal other As IPNMLSelectionRO) As IPNMLSelectionRO Implements IPNMLSelectionRO.Except
            Dim otherArcs As IPNMLArcsRO = other.Arcs
            Dim result As New PNMLSelection(_net)
            For Each e As PNMLNetElement In _items
                If TypeOf e Is PNMLNode Then
                    If Not other.Contains(DirectCast(e, PNMLNode)) Then result.Add(e)
                ElseIf Not otherArcs.Contains(DirectCast(e, PNMLArc)) Then
                    result.Add(e)
                End If
            Next
            Return result
        End Function
        Public ReadOnly Property Nodes As IPNMLsRO(Of PNMLNode) Implements IPNMLSelectionRO.Nodes
            Get
                Return New PNMLs(Of PNMLNode)(NodeList())
            End Get
        End Property
        Public ReadOnly Property Arcs As IPNMLArcsRO Implements IPNMLSelectionRO.Arcs
            Get
                Return New PNMLArcs(_items.OfType(Of PNMLArc)())
            End Get
        End Property
        Public Function Contains(ByVal node As PNMLNode) As Boolean Implements IPNMLSelectionRO.Contains
            Return _items.Contains(node)
        End Function
        ''' <summary>The selection plus every stored arc that touches one of its nodes.</summary>
        Public ReadOnly Property Contour As IPNMLSelectionRO Implements IPNMLSelectionRO.Contour
            Get
                Dim result As New PNMLSelection(_net)
                For Each e As PNMLNetElement In _items
                    result.Add(e)
                Next
                For Each n As PNMLNode In NodeList()
                    For Each a As PNMLArc In n.StoredArcs()
                        result.Add(a)
                    Next
                Next
                Return result
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements IPNMLSelection.IsEmpty
            Get
                Return _items.Count = 0
            End Get
        End Property
        Public Sub Clear() Implements IPNMLSelection.Clear
            _items.Clear()
        End Sub
        ''' <summary>Adds the element unless it is already selected.</summary>
        Public Sub Add(ByVal elem As PNMLNetElement) Implements IPNMLSelection.Add
            If Not _items.Contains(elem) Then _items.Add(elem)
        End Sub
    End Class

    ''' <summary>Map from arc to an attachment point; an unset arc gives Point.Empty.</summary>
    Public Interface IPNMLArc2Point
        Default Property Item(ByVal arc As PNMLArc) As Point
    End Interface

    Public Class PNMLArc2Point
        Implements IPNMLArc2Point

        Private ReadOnly _points As Dictionary(Of PNMLArc, Point)

        ''' <summary>Fresh empty map.</summary>
        Public Sub New()
            _points = New Dictionary(Of PNMLArc, Point)
        End Sub
        Default Public Property Item(ByVal arc As PNMLArc) As Point Implements IPNMLArc2Point.Item
            Get
                Dim p As Point = Point.Empty
                _points.TryGetValue(arc, p)
                Return p
            End Get
            Set(ByVal value As Point)
                _points(arc) = value
            End Set
        End Property
    End Class

    ''' <summary>What an editor shows: the current net and the selection within it.</summary>
    Public Class PNMLEditState

        Private _net As PNMLNet
        Private _selection As IPNMLSelection

        ''' <summary>Default state: a new empty document, nothing selected.</summary>
        Public Sub New()
            _net = New PNMLDocument()
            _selection = New PNMLSelection(_net)
        End Sub
        ''' <summary>Net currently shown; setting it raises NetChanged(old, new).</summary>
        Public Property Net As PNMLNet
            Get
                Return _net
            End Get
            Set(ByVal value As PNMLNet)
                If value Is _net Then Return
                Dim old As PNMLNet = _net
                _net = value
                _selection = New PNMLSelection(value)
                RaiseEvent NetChanged(old, value)
            End Set
        End Property
        ''' <summary>Current selection within Net.</summary>
        Public Property Selection As IPNMLSelection
            Get
                Return _selection
            End Get
            Set(ByVal value As IPNMLSelection)
                _selection = value
            End Set
        End Property
        ''' <summary>Copy that owns its own selection.</summary>
        Public Function Clone() As PNMLEditState
            Dim copy As New PNMLEditState()
            copy._net = _net
            copy._selection = New PNMLSelection(_net)
            For Each e As PNMLNetElement In _selection.Nodes.Cast(Of PNMLNetElement)().Concat(_selection.Arcs)
                copy._selection.Add(e)
            Next
            Return copy
        End Function
        ''' <summary>Takes over other's Net and Selection but keeps this object's identity (and its handlers); a change
        ''' of net raises NetChanged, as setting Net does (the player rebuilds its game on it).</summary>
        Public Sub ShallowlyBecome(ByVal other As PNMLEditState)
            Dim old As PNMLNet = _net
            _net = other._net
            _selection = other._selection
            If old IsNot _net Then RaiseEvent NetChanged(old, _net)
        End Sub
        ''' <summary>The shown net changed.</summary>
        Public Event NetChanged(ByVal oldNet As PNMLNet, ByVal newNet As PNMLNet)
    End Class

#End Region

#Region "Roles"

    ''' <summary>A role (resource kind) that may execute transitions; Nothing means "no role".</summary>
    Public Class PNMLRole
        Inherits PNMLObject

        Friend Sub New(ByVal id As String, ByVal name As String)
            _label.Id = id
            _label.Name = name
        End Sub

        ''' <summary>Number of actors playing the role.</summary>
        Friend Property Actors As Integer = 1
    End Class

#End Region

End Namespace
