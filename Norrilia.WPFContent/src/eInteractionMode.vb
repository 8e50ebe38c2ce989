''' <summary>
''' Friend, so the mode is usable only inside this assembly.
''' </summary>
Friend Enum eInteractionMode
    Disabled
    Normal
    ''' <summary>
    ''' Cursor is used as a ruler. mouse down sets ruler end points
    ''' </summary>
    Ruler
    ''' <summary>
    ''' Cursor is a selection box. Mouse down begins selection and Mouse Up ends the selection.
    ''' </summary>
    ZoomSelection
End Enum
