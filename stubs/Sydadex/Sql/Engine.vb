' Stands in for the engine's SQL side: shared context, views, actions, displays, targets and DATA-FROM rows.
Imports System.Xml.Linq
Imports Sydadex.Common

Namespace Sydadex.Sql

    Public Interface ISharedContext
        ReadOnly Property Logger As EngineLogger
        ''' <summary>Values that replace [[Name]] placeholders in texts.</summary>
        ReadOnly Property Variables As IDictionary(Of String, String)
    End Interface

    Public Interface IQueryStatement
        Function Execute(context As ISharedContext) As DataTable
    End Interface

    ''' <summary>DATA-FROM rows handed in by the host as a table.</summary>
    Public Class DataTableQueryStatement : Implements IQueryStatement
        Public Property Table As DataTable
        Public Sub New(table As DataTable)
            Me.Table = table
        End Sub
        Public Function Execute(context As ISharedContext) As DataTable Implements IQueryStatement.Execute
            Return Table
        End Function
    End Class

    Public Interface IHasDataProperty
        Property Data As IQueryStatement
    End Interface

    Public Interface IExpression
        ReadOnly Property IsNull As Boolean
        ReadOnly Property ConstantValue As Object
        Function Evaluate(Of T)() As T
    End Interface

    Public Interface IExpression(Of T) : Inherits IExpression
    End Interface

    Public Interface ICustomFunctionTable
        Function Table() As DataTable
    End Interface

    Public MustInherit Class DataTableSydadexView
        Public MustOverride Function Table(context As ISharedContext) As DataTable
    End Class

    Public MustInherit Class DataTableWithDataPropertySydadexView : Inherits DataTableSydadexView : Implements IHasDataProperty

        Public Property Data As IQueryStatement Implements IHasDataProperty.Data

        Public MustOverride Function IndividualTable(context As ISharedContext) As DataTable

        ''' <summary>Without Data, the view's own table; with Data, one copy per row (the view's New(original, row)), the tables merged.</summary>
        Public Overrides Function Table(context As ISharedContext) As DataTable
            If Data Is Nothing Then Return IndividualTable(context)
            Dim result As New DataTable
            For Each row As DataRow In Data.Execute(context).Rows
                Dim copy = DirectCast(Activator.CreateInstance(Me.GetType, Me, row), DataTableWithDataPropertySydadexView)
                result.Merge(copy.IndividualTable(context), False, MissingSchemaAction.Add)
            Next
            Return result
        End Function
    End Class

    Public MustInherit Class EngineAction

        Private Engine As EngineContext

        Public MustOverride Sub Invoke(engine As EngineContext)

        Public Overridable ReadOnly Property ShortDescription As String
            Get
                Return If(Me.GetType.GetAttribute(Of SDL)?.Name, Me.GetType.Name)
            End Get
        End Property

        ''' <summary>The log of the engine that runs the action (the console before it runs).</summary>
        Protected ReadOnly Property Logger As EngineLogger
            Get
                Return If(Engine?.Logger, New EngineLogger(Console.Out))
            End Get
        End Property

        Public Sub Execute(engine As EngineContext)
            Me.Engine = engine
            Invoke(engine)
        End Sub

        ''' <summary>One copy per row of Data, made with the action's New(parent, row), each executed in turn.</summary>
        Protected Sub ExecuteDataActions(engine As EngineContext)
            For Each row As DataRow In DirectCast(Me, IHasDataProperty).Data.Execute(engine).Rows
                DirectCast(Activator.CreateInstance(Me.GetType, Me, row), EngineAction).Execute(engine)
            Next
        End Sub

        Protected Overridable Function CreateActions() As IEnumerable(Of EngineAction)
            Return {}
        End Function

        Public ReadOnly Property SubActions As IEnumerable(Of EngineAction)
            Get
                Return CreateActions()
            End Get
        End Property

    End Class

    Public Module EngineActionExtensions
        <Runtime.CompilerServices.Extension>
        Public Sub Execute(actions As IEnumerable(Of EngineAction), engine As EngineContext)
            For Each action In actions
                action.Execute(engine)
            Next
        End Sub
    End Module

    ''' <summary>Shows a table as HTML.</summary>
    Public MustInherit Class HtmlDisplay
        Public Property DataTable As DataTable
        Public MustOverride Function GetContent() As XElement
    End Class

    ''' <summary>Saves the tables of a result to Location.</summary>
    Public MustInherit Class FileTarget
        Public Property Location As FileLocation
        Public MustOverride Function SaveActionDescription() As String
        Public MustOverride Sub SaveDataset(ds As DataSet)
    End Class

End Namespace
