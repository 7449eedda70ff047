''' <summary>
''' Callback signature with no parameters and no return value; any argumentless Sub can be assigned
''' to it.
''' </summary>
Public Delegate Sub Connected()
