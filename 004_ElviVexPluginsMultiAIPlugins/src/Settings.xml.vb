Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary


''' <summary>
''' Both properties are Shared, so they hold one process-wide state, and serializing an instance
''' of this class stores neither of them.
''' </summary>
<Serializable()>
Public Class AppSettings

    ''' <summary>
    ''' Lưu thông tin danh sách hệ thống kết nối (real time)
    ''' </summary>
    Public Shared Property SourceSystems As List(Of SourceSystemInfo)

    ''' <summary>
    ''' key, value: new Guid, SourceSystem.Guid
    ''' </summary>
    Public Shared Property SourceSystemGuidMapping As Dictionary(Of String, String)

End Class
