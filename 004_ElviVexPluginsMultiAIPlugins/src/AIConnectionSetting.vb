''' <summary>
''' Carries no members; ResponseWrapper.InitAIServerConnection optionally passes one to
''' RequestAPI.InitialDefaultClientAPI.
''' </summary>
Public Class AIConnectionSetting

End Class
