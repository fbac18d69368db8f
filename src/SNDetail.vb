''' <summary>
''' Holds one device's serial number and numeric type code and classifies the device by range: below
''' 100 is a door, 200 to 299 a UDP face/fingerprint device, 300 to 399 a POS. The face and
''' fingerprint checks return the stored read flags.
''' </summary>
Public Class SNDetail
    Public SN As String
    Public SNType As Integer

    Public Property IsReadFingerprint As Boolean
    Public Property IsReadInfraredFace As Boolean
    Public Property IsReadDynamicFace As Boolean
    Public Property Doors As Integer

    Public Function IsUDPDrive_Face_FP() As Boolean
        Return SNType >= 200 And SNType < 300
    End Function

    Public Function IsFace() As Boolean
        Return IsReadDynamicFace
    End Function

    Public Function IsFP() As Boolean
        Return IsReadFingerprint
    End Function

    Public Function IsDoor() As Boolean
        Return SNType < 100
    End Function

    Public Function IsPOS() As Boolean
        Return SNType >= 300 And SNType < 400
    End Function
End Class
