' Stand-in for the Genetec host SDK (Genetec.Sdk.Plugin): the base of a server-side role plug-in.
' The host creates the plug-in class, gives it the engine (Start), and reads the states it reports.

Namespace Genetec.Sdk.Plugin

    <AttributeUsage(AttributeTargets.Class)>
    Public Class PluginPropertyAttribute
        Inherits Attribute
        Public Sub New(descriptorType As Type)
            Me.DescriptorType = descriptorType
        End Sub
        Public ReadOnly Property DescriptorType As Type
    End Class

    Public Class PluginStateEntry
        Public Sub New(name As String, state As String)
            Me.Name = name
            Me.State = state
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property State As String
    End Class

    Public MustInherit Class PluginDescriptor
        Public Overridable ReadOnly Property PluginGuid As Guid
        Public Overridable ReadOnly Property Name As String
        Public Overridable ReadOnly Property Description As String
        Public Overridable ReadOnly Property SpecificDefaultConfig As String
    End Class

    Public MustInherit Class Plugin
        Implements IDisposable

        Private ReadOnly _States As New List(Of PluginStateEntry)

        ''' <summary>The states the plug-in reported, in order.</summary>
        Public ReadOnly Property States As IReadOnlyList(Of PluginStateEntry)
            Get
                Return _States
            End Get
        End Property

        Protected ReadOnly Property Engine As IEngine

        ''' <summary>The host's part: hands over the engine, starts the plug-in, then reports it loaded.</summary>
        Public Sub Start(engine As IEngine)
            _Engine = engine
            OnPluginStart()
            OnPluginLoaded()
        End Sub

        Protected Sub ModifyPluginState(entry As PluginStateEntry)
            _States.Add(entry)
        End Sub

        Protected Overridable Sub OnPluginStart()
        End Sub

        Protected Overridable Sub OnPluginLoaded()
        End Sub

        Protected Overridable Sub OnQueryReceived(args As EventsArgs.ReportQueryReceivedEventArgs)
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
    End Class

End Namespace
