''' <summary>
''' A light launched into the simulator: its listSimObjects index, the object ID the simulator
''' assigned (0 until then) and the state last sent to it.
''' </summary>
Friend Class Active
    Friend Index_SimObject As Integer
    Friend ID As UInteger
    Friend LastValue As Long
End Class
