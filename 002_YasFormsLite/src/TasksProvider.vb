''' <summary>
''' Supplies the countable, read-only tasks available to a given role.
''' </summary>
Public Delegate Function TasksProvider(ByVal role As PNML.PNMLRole) As PNML.Collections.IPNMLTasksCountableRO
