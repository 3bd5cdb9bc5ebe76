''' <summary>
''' Meta buttons names
''' </summary>
''' <remarks></remarks>
Public Enum JoystickButton As Byte
    A = 0
    B = 1
    X = 2
    Y = 3
    Up = 4
    Down = 5
    Left = 6
    Right = 7
    Tilt_Up = 8
    Tilt_Down = 9
    Tilt_Left = 10
    Tilt_Right = 11
    Shake = 12
    TrackBall = 13
    Search = 14
    Back = 15
    G = 16
    H = 17
    StartButton = 18
    SelectButton = 19
    ''' <summary>
    ''' PlayerKeyDictionary seeds a key slot for every member here, No_Button included.
    ''' </summary>
    No_Button = &H7F
End Enum
