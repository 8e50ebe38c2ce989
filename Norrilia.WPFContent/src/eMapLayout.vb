''' <summary>
''' Enumeration used to define the appearance of the maps window.
''' </summary>
Public Enum eMapLayout
    ''' <summary>
    ''' Undefined layout. 
    ''' </summary>
    Undefined
    ''' <summary>
    ''' Layout where the Station/Event window is hidden and only one map is visible.
    ''' </summary>
    OneMap
    ''' <summary>
    ''' Layout where the Station/Event window is visible and 2 maps are arranged horizontally
    ''' </summary>
    TwoHorizontal
    ''' <summary>
    ''' Layout where the Station/Event window is visible and 2 maps are arranged vertically
    ''' </summary>
    TwoVertical
    ''' <summary>
    ''' Layout where all maps are shown. The windows are arranged in a 2 x 2 matrix.
    ''' </summary>
    FourMaps
End Enum
