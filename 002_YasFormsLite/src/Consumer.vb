''' <summary>
''' Callback that receives the chosen transition, its token case and the role.
''' </summary>
Public Delegate Sub Consumer(ByVal trans As PNML.PNMLTransition, ByVal tokenCase As PNML.PNMLCase, ByVal role As PNML.PNMLRole)
