' Stand-in for the Genetec host SDK (Genetec.Sdk.Queries, Genetec.Sdk.EventsArgs): the entity
' configuration report, answered from the entities the stand-in engine holds.
Imports System.Data

Namespace Genetec.Sdk.Queries

    Public MustInherit Class ReportQuery
        Protected ReadOnly Engine As Engine
        Protected Sub New(engine As Engine)
            Me.Engine = engine
        End Sub
        Public MustOverride Function Query() As QueryCompletedEventArgs
    End Class

    Public Class EntityConfigurationQuery
        Inherits ReportQuery
        Friend Sub New(engine As Engine)
            MyBase.New(engine)
        End Sub
        Public ReadOnly Property EntityTypeFilter As New List(Of EntityType)
        Public Property Name As String
        Public Property NameSearchMode As StringSearchMode

        ''' <summary>One row per matching entity; column 0 holds its Guid.</summary>
        Public Overrides Function Query() As QueryCompletedEventArgs
            Dim table As New DataTable()
            table.Columns.Add("Guid", GetType(Guid))
            For Each entity In Engine.Entities
                If EntityTypeFilter.Count > 0 AndAlso Not EntityTypeFilter.Contains(entity.EntityType) Then Continue For
                If Name IsNot Nothing Then
                    Dim matches = If(NameSearchMode = StringSearchMode.Exact,
                                     String.Equals(entity.Name, Name, StringComparison.OrdinalIgnoreCase),
                                     entity.Name IsNot Nothing AndAlso entity.Name.StartsWith(Name, StringComparison.OrdinalIgnoreCase))
                    If Not matches Then Continue For
                End If
                table.Rows.Add(entity.Guid)
            Next
            Return New QueryCompletedEventArgs(True, table)
        End Function
    End Class

    Public Class QueryCompletedEventArgs
        Inherits EventArgs
        Public Sub New(success As Boolean, data As DataTable)
            Me.Success = success
            Me.Data = data
        End Sub
        Public ReadOnly Property Success As Boolean
        Public ReadOnly Property Data As DataTable
    End Class

End Namespace

Namespace Genetec.Sdk.EventsArgs

    Public Class ReportQueryReceivedEventArgs
        Inherits EventArgs
    End Class

End Namespace
