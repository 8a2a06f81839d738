''' <summary>
''' Starts role picking for a net, sending picks to a consumer and reading tasks from a provider.
''' </summary>
Public Interface IPNMLRolePicker
    Sub StartPickingRolesFor(ByVal net As PNML.PNMLNet, ByVal consumer As Consumer, ByVal prov As TasksProvider)
End Interface
