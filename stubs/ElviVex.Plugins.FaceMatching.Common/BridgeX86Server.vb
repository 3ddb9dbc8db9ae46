' Stand-in for the maker's BridgeX86Server, the bridge to the x86 face detection and tracking engine
' that runs in a helper process. The engine can't be had: this stand-in starts no process and detects
' nothing. StartProcess makes Instance available, StopProcess and Abort drop it, and every detection
' call returns an empty list.
Imports System.Collections.Generic

Namespace ElviVex.Plugins.FaceMatching.Common

    Public Class BridgeX86Server

        Private Shared _Instance As BridgeX86Server

        ''' <summary>The running bridge, or Nothing while none is started.</summary>
        Public Shared ReadOnly Property Instance As BridgeX86Server
            Get
                Return _Instance
            End Get
        End Property

        Public Shared Sub StartProcess()
            If _Instance Is Nothing Then
                _Instance = New BridgeX86Server()
            End If
        End Sub

        Public Shared Sub StopProcess()
            _Instance = Nothing
        End Sub

        Public Shared Sub Abort()
            _Instance = Nothing
        End Sub

        ''' <summary>Starts tracking on a BMP frame; returns the faces found (none here).</summary>
        Public Function FaceTrackExecTrackingFirst(image As Byte(), trackingId As Integer) As List(Of DetectResult)
            Return New List(Of DetectResult)()
        End Function

        ''' <summary>Tracks one known face on a BMP frame; returns where it is now (nowhere here).</summary>
        Public Function FaceTrackExecTracking(image As Byte(), trackingId As Integer) As List(Of DetectResult)
            Return New List(Of DetectResult)()
        End Function

        ''' <summary>Detects the faces in an image file; returns them (none here).</summary>
        Public Function FaceDetectExecDetect(fileName As String, maxSize As Integer, minFaceCount As Integer, imageSize As Integer) As List(Of DetectResult)
            Return New List(Of DetectResult)()
        End Function
    End Class

End Namespace
