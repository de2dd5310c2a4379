' Four quality levels, XQ (0) through LQ (3), in the SuperAudio namespace.
Namespace SuperAudio
Public Enum AudioQuality
    XQ
    HQ
    SQ
    LQ
End Enum
End Namespace
