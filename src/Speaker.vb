''' <summary>
''' Eighteen speaker positions, valued 0 (FrontLeft) to 17 (TopBackRight) in declaration order.
''' </summary>
Public Enum Speaker
    FrontLeft
    FrontRight
    FrontCenter
    LowFrequency
    BackLeft
    BackRight
    FrontLeftOfCenter
    FrontRightOfCenter
    BackCenter
    SideLeft
    SideRight
    TopCenter
    TopFrontLeft
    TopFrontCenter
    TopFrontRight
    TopBackLeft
    TopBackCenter
    TopBackRight
End Enum
