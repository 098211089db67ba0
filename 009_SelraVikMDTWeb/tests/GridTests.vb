Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web
Imports Telerik.Web.Mvc
Imports Xunit

''' <summary>
''' The computer list's grid data: ComputerController._Index answers the grid's ajax request with
''' the computers as JSON, sorted and paged as the grid asks.
''' </summary>
Public Class GridTests
    Implements IClassFixture(Of MDTDatabase)

    ''' <summary>
    ''' One MDTDatabase per test class, through xUnit's class fixture. Its EntityConnectionString is
    ''' where the computers below are added.
    ''' </summary>
    Private ReadOnly db As MDTDatabase

    Sub New(db As MDTDatabase)
        Me.db = db
    End Sub

    ''' <summary>
    ''' Both the indexer and Headers read the same collection. The one set of fields therefore
    ''' serves as the ajax header and as the grid's request values: sort by Description descending,
    ''' page 2, two rows a page.
    ''' </summary>
    Private Class Request
        Inherits HttpRequestBase
        Private ReadOnly _Fields As New NameValueCollection From {{"X-Requested-With", "XMLHttpRequest"}, {"orderBy", "Description-desc"}, {"page", "2"}, {"size", "2"}}
        Default Public Overrides ReadOnly Property Item(key As String) As String
            Get
                Return _Fields(key)
            End Get
        End Property
        Public Overrides ReadOnly Property Headers As NameValueCollection
            Get
                Return _Fields
            End Get
        End Property
    End Class

    Private Class Context
        Inherits HttpContextBase
        Public Overrides ReadOnly Property Request As HttpRequestBase = New Request
        Public Overrides Property User As System.Security.Principal.IPrincipal
    End Class

    <Fact>
    Public Sub ComputerGrid_SortedAndPagedJson()
        Dim computers As New ComputerService(New ComputerRepository(db.EntityConnectionString))
        For Each name In {"Grid-A", "Grid-B", "Grid-C", "Grid-D", "Other"}
            computers.AddComputer(New ComputerDetailsModel With {.Description = name, .AssetTag = "T-" & name})
        Next
        Using domain As New SettingsDomain(db.Settings(False))
            ' Worked: the filter "Grid-" leaves four of the five computers, so total is 4. Sorted
            ' descending they run D, C, B, A, and page 2 of size 2 holds B then A.
            Assert.Equal("4: Grid-B, Grid-A", domain.Run(AddressOf GridData))
        End Using
    End Sub

    Private Shared Function GridData() As String
        Dim controller As New ComputerController
        controller.ControllerContext = New ControllerContext(New Context, New RouteData, controller)
        ' Built by hand for the _Index method, not cancelled and with no exception, so the
        ' attribute sees an action that ran normally.
        Dim executed As New ActionExecutedContext(controller.ControllerContext, New ReflectedActionDescriptor(GetType(ComputerController).GetMethod("_Index"), "_Index", New ReflectedControllerDescriptor(GetType(ComputerController))), False, Nothing)
        executed.Result = controller._Index("Grid-")
        ' The result must be set before this call. The attribute turns it into the JsonResult read
        ' below, whose data is a dictionary holding "total" and "data".
        Call New GridActionAttribute().OnActionExecuted(executed)

        Dim json = CType(CType(executed.Result, JsonResult).Data, IDictionary(Of String, Object))
        Return json("total") & ": " & String.Join(", ", CType(json("data"), IEnumerable(Of Object)).Select(Function(c) CType(c, ComputerDetailsModel).Description))
    End Function

End Class
