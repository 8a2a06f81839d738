' Holds shared on/off switches that decide which net elements, arc kinds and labels the drawing
' code shows, each created with its default value, and builds an object's label text from the two
' label switches.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports PNML
Imports PNMLUtilities
Public Module Features
#Region "Global variables used in Drawing"
    Public DrawAssignedNames As New BooleanObservable(True)
    Public DrawIdentifiers As New BooleanObservable(False)
    Public DrawStores As New BooleanObservable(True)
    Public DrawBeginAndEndChannels As New BooleanObservable(True)
    Public DrawCapacityChannels As New BooleanObservable(True)
    Public DrawOneToOneChannels As New BooleanObservable(True)
    Public DrawJoinAndSplitChannels As New BooleanObservable(True)
    Public DrawResetterArcs As New BooleanObservable(True)
    Public DrawInhibitorArcs As New BooleanObservable(True)
    Public DrawBiflows As New BooleanObservable(True)
    Public DrawJoinAndSplitTransitions As New BooleanObservable(True)
    Public DrawOneToOneTransitions As New BooleanObservable(True)
    Public DrawArcsAsSplines As New BooleanObservable(False)
    Public DrawConnectionTypeArrows As New BooleanObservable(False)
    Public DrawResetArcsDashed As New BooleanObservable(True)
    Public MarkTimednessOnUntimedTransitions As New BooleanObservable(False)
#End Region

    ''' <summary>
    ''' Combines name and id according to the two flags: name "P1" with id "p7" gives "P1 (p7)" with
    ''' both on, "P1" with names only, "(p7)" with ids only, and an empty string with both off.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Function NameToDisplay(ByVal obj As PNML.IPNMLObject) As String
        Dim str As String = ""
        If DrawAssignedNames.Value Then
            str &= obj.Name
            If DrawIdentifiers.Value Then
                str &= " (" & obj.Id & ")"
            End If
        ElseIf DrawIdentifiers.Value Then
            str &= "(" & obj.Id & ")"
        End If
        Return str
    End Function

End Module
