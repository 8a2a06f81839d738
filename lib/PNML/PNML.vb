' Namespace PNML: the object model of Petri nets (objects, net elements, nets, documents,
' selections, edit state, roles, cases, tasks) and the visitor base used by the drawing code.
' API sketch: signatures only; every body throws NotImplementedException.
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

    ''' <summary>Base class of every model object.</summary>
    Public MustInherit Class PNMLObject
        Implements IPNMLObject

        Public ReadOnly Property Id As String Implements IPNMLObject.Id
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Property Name As String Implements IPNMLObject.Name
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public ReadOnly Property Document As PNMLDocument Implements IPNMLObject.Document
            Get
                Throw New NotImplementedException()
            End Get
        End Property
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

        ''' <summary>Double dispatch: place -> visitPlace, reference place -> visitReferencePlace, transition -> visitTransition,
        ''' page -> visitPage, comment -> visitComment, in-page -> visitInPage, any arc -> visitArc.</summary>
        Public Overridable Sub Accept(ByVal visitor As visitEPNML)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>The net that holds this element (callers cast it to PNMLNet).</summary>
        Public ReadOnly Property Container As IPNMLNet
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>A node: place, reference place, transition, page, comment or in-page.</summary>
    Public MustInherit Class PNMLNode
        Inherits PNMLNetElement

        Public ReadOnly Property Left As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Top As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Right As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Bottom As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Width As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Centre x.</summary>
        Public ReadOnly Property cX As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Centre y.</summary>
        Public ReadOnly Property cY As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Center As Point
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Width x Height.</summary>
        Public ReadOnly Property Dimension As Size
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Bounds As Rectangle
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Hollow nodes (comments, in-pages) are hit only near their outline.</summary>
        Public ReadOnly Property IsHollow As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Incoming arcs, virtual arcs included.</summary>
        Public ReadOnly Property InputArcsWithVirtual As IPNMLArcsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Outgoing arcs, virtual arcs included.</summary>
        Public ReadOnly Property OutputArcsWithVirtual As IPNMLArcsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>All arcs touching the node, virtual arcs included.</summary>
        Public ReadOnly Property ConnectingArcsWithVirtual As IPNMLArcsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>Common base of places and reference places.</summary>
    Public MustInherit Class PNMLRefOrPlace
        Inherits PNMLNode

        ''' <summary>The place itself, or the place a reference place stands for.</summary>
        Public ReadOnly Property MyPlace As PNMLPlace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Kind of arc a reference place stands for: "inhibitor", "reset", "inflow", "outflow", "biflow", "" ...</summary>
        Public ReadOnly Property ArcType As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Arcs touching the place including those on its reference places.</summary>
        Public ReadOnly Property ConnectingArcsInclRefs As IPNMLArcsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PNMLPlace
        Inherits PNMLRefOrPlace

        Public ReadOnly Property IsCaseSensitive As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Store place (drawn as a cylinder, hidden in UML).</summary>
        Public ReadOnly Property IsStore As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Transitions with an arc into the place.</summary>
        Public ReadOnly Property Preset As IPNMLTransitionsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Transitions with an arc out of the place.</summary>
        Public ReadOnly Property Postset As IPNMLTransitionsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>The place this one is the capacity place of; Nothing otherwise.</summary>
        Public ReadOnly Property CapacityFor As PNMLPlace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Tokens (cases) currently in the place.</summary>
        Public ReadOnly Property Marking As IPNMLPlaceMarkingRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PNMLReferencePlace
        Inherits PNMLRefOrPlace

        ''' <summary>The arc this reference place is tied to.</summary>
        Public ReadOnly Property Arc As PNMLArc
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>Common base of transitions and pages.</summary>
    Public MustInherit Class PNMLProcess
        Inherits PNMLNode
    End Class

    Public Class PNMLTransition
        Inherits PNMLProcess

        ''' <summary>XOR (decision) transition.</summary>
        Public ReadOnly Property IsXor As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Mixed-case XOR.</summary>
        Public Function IsMixedCase() As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>Emitter: creates cases.</summary>
        Public ReadOnly Property IsEmitter As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Collector: ends cases.</summary>
        Public ReadOnly Property IsCollector As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property IsTimed As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Roles allowed to execute the transition; empty means role-less.</summary>
        Public ReadOnly Property PossibleRoles As IPNMLsRO(Of PNMLRole)
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>A page node: stands for a subnet.</summary>
    Public Class PNMLPage
        Inherits PNMLProcess
        Implements IPNMLSubnetContainer

        ''' <summary>The page behaves as a place-XOR (drawn as a diamond).</summary>
        Public ReadOnly Property IsPlaceXor As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>The subnet this page stands for (the "page net"); also IPNMLSubnetContainer.Subnet.</summary>
        Public ReadOnly Property net As IPNMLNet Implements IPNMLSubnetContainer.Subnet
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PNMLComment
        Inherits PNMLNode

        ''' <summary>Comment text.</summary>
        Public ReadOnly Property Description As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>A page drawn inline in its net, grouping nodes.</summary>
    Public Class PNMLInPage
        Inherits PNMLNode

        ''' <summary>The nodes grouped by this in-page.</summary>
        Public ReadOnly Property Members As IPNMLSelectionRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public MustInherit Class PNMLArc
        Inherits PNMLNetElement

        ''' <summary>Arc type: "reset", "inhibitor", "biflow", "inflow", "outflow", ...</summary>
        Public ReadOnly Property FullType As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property NrTokensConsumed As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property NrTokensProduced As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property sourceNode As PNMLNode
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property targetNode As PNMLNode
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Point next to the source along the arc (first support point or the far end).</summary>
        Public ReadOnly Property SourceAdjacentPoint As Point
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Point next to the target along the arc.</summary>
        Public ReadOnly Property TargetAdjacentPoint As Point
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Bend points, 1-based.</summary>
        Public ReadOnly Property SupportPoints As IPointsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>An arc between a process (transition or page) and a place.</summary>
    Public MustInherit Class PNMLProcessPlaceArc
        Inherits PNMLArc

        ''' <summary>The place end.</summary>
        Public ReadOnly Property placeNode As PNMLRefOrPlace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PNMLTransPlaceArc
        Inherits PNMLProcessPlaceArc

        ''' <summary>The transition end.</summary>
        Public ReadOnly Property transNode As PNMLTransition
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared Function IsDirectedChannelType(ByVal fullType As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function IsStoreType(ByVal fullType As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class PNMLPagePlaceArc
        Inherits PNMLProcessPlaceArc

        ''' <summary>The place inside the page (subnet) the arc is bound to.</summary>
        Public ReadOnly Property Pin As PNMLNode
            Get
                Throw New NotImplementedException()
            End Get
        End Property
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

        Public ReadOnly Property ContentAsSelection As IPNMLSelection Implements IPNMLNet.ContentAsSelection
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property PortsThenPages As IPNMLsRO(Of IPNMLSubnetContainer) Implements IPNMLNet.PortsThenPages
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Nodes As IPNMLsRO(Of PNMLNode) Implements IPNMLNet.Nodes
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function AllNets() As IPNMLNetsCountableRO Implements IPNMLNet.AllNets
            Throw New NotImplementedException()
        End Function
        ''' <summary>No elements.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Deep copy; on a document it returns a PNMLDocument.</summary>
        Public Overridable Function Clone() As PNMLNet
            Throw New NotImplementedException()
        End Function
        ''' <summary>Transitions directly in this net.</summary>
        Public ReadOnly Property trans As IPNMLTransitionsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Page nodes directly in this net.</summary>
        Public ReadOnly Property page As IPNMLsRO(Of PNMLPage)
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>All nodes, then all arcs including virtual ones.</summary>
        Public ReadOnly Property NodesThenArcsWithVirtual As IPNMLNetElementEnumerable
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>The root net of a file, with file path, game state and document-wide queries.</summary>
    Public Class PNMLDocument
        Inherits PNMLNet

        ''' <summary>Empty document.</summary>
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>File the document was read from or saved to; "" for a new document.</summary>
        Public Property FilePath As String
        ''' <summary>Moves all coordinates so that the diagram's left-top is at (0,0).</summary>
        Public Sub ShiftOriginsToLeftTop()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Moves a pasted net back around the centre.</summary>
        Public Sub ShiftOriginsToCenter()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>The (sub)net with this id; Nothing if unknown.</summary>
        Public Function NetByID(ByVal id As String) As PNMLNet
            Throw New NotImplementedException()
        End Function
        ''' <summary>Every transition of every net of the document.</summary>
        Public ReadOnly Property AllTransitions As IPNMLTransitionsRO
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Document-level flag: cases are distinguished.</summary>
        Public ReadOnly Property IsCaseSensitive As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>Live token-game state of the document.</summary>
        Public ReadOnly Property GameState As PNMLTokenGame.PNMLGameState
            Get
                Throw New NotImplementedException()
            End Get
        End Property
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

        ''' <summary>Empty selection in the given net.</summary>
        Public Sub New(ByVal net As PNMLNet)
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property Net As PNMLNet Implements IPNMLSelectionRO.Net
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property AsDocument As PNMLDocument Implements IPNMLSelectionRO.AsDocument
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property BoundingBox As Rectangle Implements IPNMLSelectionRO.BoundingBox
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function BoundingBoxMargined() As Rectangle Implements IPNMLSelectionRO.BoundingBoxMargined
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property NodesThenArcsWithVirtual As IPNMLNetElementEnumerable Implements IPNMLSelectionRO.NodesThenArcsWithVirtual
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Except(ByVal other As IPNMLSelectionRO) As IPNMLSelectionRO Implements IPNMLSelectionRO.Except
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Nodes As IPNMLsRO(Of PNMLNode) Implements IPNMLSelectionRO.Nodes
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Arcs As IPNMLArcsRO Implements IPNMLSelectionRO.Arcs
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Contains(ByVal node As PNMLNode) As Boolean Implements IPNMLSelectionRO.Contains
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Contour As IPNMLSelectionRO Implements IPNMLSelectionRO.Contour
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean Implements IPNMLSelection.IsEmpty
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Clear() Implements IPNMLSelection.Clear
            Throw New NotImplementedException()
        End Sub
        Public Sub Add(ByVal elem As PNMLNetElement) Implements IPNMLSelection.Add
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>Map from arc to an attachment point; an unset arc gives Point.Empty.</summary>
    Public Interface IPNMLArc2Point
        Default Property Item(ByVal arc As PNMLArc) As Point
    End Interface

    Public Class PNMLArc2Point
        Implements IPNMLArc2Point

        ''' <summary>Fresh empty map.</summary>
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        Default Public Property Item(ByVal arc As PNMLArc) As Point Implements IPNMLArc2Point.Item
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Point)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class

    ''' <summary>What an editor shows: the current net and the selection within it.</summary>
    Public Class PNMLEditState

        ''' <summary>Default state.</summary>
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Net currently shown; setting it raises NetChanged(old, new).</summary>
        Public Property Net As PNMLNet
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As PNMLNet)
                Throw New NotImplementedException()
            End Set
        End Property
        ''' <summary>Current selection within Net.</summary>
        Public Property Selection As IPNMLSelection
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IPNMLSelection)
                Throw New NotImplementedException()
            End Set
        End Property
        ''' <summary>Copy that owns its own selection.</summary>
        Public Function Clone() As PNMLEditState
            Throw New NotImplementedException()
        End Function
        ''' <summary>Takes over other's Net and Selection but keeps this object's identity (and its handlers).</summary>
        Public Sub ShallowlyBecome(ByVal other As PNMLEditState)
            Throw New NotImplementedException()
        End Sub
        ''' <summary>The shown net changed.</summary>
        Public Event NetChanged(ByVal oldNet As PNMLNet, ByVal newNet As PNMLNet)
    End Class

#End Region

#Region "Roles, cases, tasks"

    ''' <summary>A role (resource kind) that may execute transitions; Nothing means "no role".</summary>
    Public Class PNMLRole
        Inherits PNMLObject
    End Class

#End Region

End Namespace
