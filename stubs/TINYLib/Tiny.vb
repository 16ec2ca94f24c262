' Stand-in for the hardware lock's library (TINYLib): there is no lock here.
' Every call leaves TinyErrCode at "no lock found" and reports no ID, serial or data.
Namespace TINYLib

    Public Class _DTiny
        Public Enum tagBerErrCode
            BER_OK = 0
            BER_NOT_FOUND = 1
        End Enum
    End Class

    Public Class Tiny
        Public Property ServerIP As String
        Public Property UserPassWord As String
        Public Property ShowTinyInfo As Boolean
        Public Property NetWorkINIT As Boolean
        Public Property Counter As Int32

        Public ReadOnly Property TinyErrCode As _DTiny.tagBerErrCode
            Get
                Return _DTiny.tagBerErrCode.BER_NOT_FOUND
            End Get
        End Property

        Public ReadOnly Property SpecialID As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property SerialNumber As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property DataPartition As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property OnLineUsers As Int32
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property NTUser As Int32
            Get
                Return 0
            End Get
        End Property

        Public Sub FirstTinyHID(ByVal password As String)
        End Sub

        Public Sub DisconnectFromTinyHID()
        End Sub

        Public Sub SetTrackingNtUser(ByVal tracking As Boolean)
        End Sub

        Public Function GetSpecialIDHID() As String
            Return ""
        End Function

        Public Function GetSerialNumberHID() As String
            Return ""
        End Function

        Public Function GetDataPartitionHID(ByVal start As Int32, ByVal length As Int32) As String
            Return ""
        End Function

        Public Sub SetDataPartitionHID(ByVal data As String)
        End Sub

        Public Function GetCounterHID() As Int32
            Return 0
        End Function

        Public Sub SetCounterHID(ByVal value As Int32)
        End Sub
    End Class

End Namespace
