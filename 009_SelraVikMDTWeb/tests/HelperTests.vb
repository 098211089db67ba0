Imports System.ComponentModel.DataAnnotations
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Omu.ValueInjecter
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web
Imports Xunit

Public Class HelperTests

    ''' <summary>
    ''' Numbers and Plain have the same three names. Count and Size swap between nullable and not,
    ''' and Name is a String in both, so each direction of injection has exactly one pair its rule
    ''' copies.
    ''' </summary>
    Public Class Numbers
        Public Property Count As Integer?
        Public Property Size As Integer
        Public Property Name As String
    End Class

    Public Class Plain
        Public Property Count As Integer
        Public Property Size As Integer?
        Public Property Name As String
    End Class

    <Fact>
    Public Sub NullablesToNormal_CopiesOnlyNullableToPlainOfTheSameType()
        Dim target = New Plain With {.Size = 9, .Name = "kept"}
        ' Worked: Count goes from Integer? 4 into Integer, so it is copied. Size goes from Integer
        ' into Integer? and Name from String into String, so neither is copied, and 9 and "kept"
        ' remain.
        target.InjectFrom(Of NullablesToNormal)(New Numbers With {.Count = 4, .Size = 5, .Name = "x"})
        Assert.Equal({"4", "9", "kept"}, {target.Count.ToString(), target.Size.ToString(), target.Name})

        Dim back = New Numbers
        ' The other way, Plain.Count 3 lands in the nullable Numbers.Count. Plain.Size is Nothing
        ' and goes from nullable to plain, so it is not copied, and Numbers.Size keeps its default
        ' 0.
        back.InjectFrom(Of NormalToNullables)(New Plain With {.Count = 3, .Size = 7})
        Assert.Equal({"3", "0"}, {back.Count.ToString(), back.Size.ToString()})
    End Sub

    ''' <summary>
    ''' ApplicationPath "/mdt" is the root that every asset URL below is expected to begin with.
    ''' </summary>
    Private Class Request
        Inherits HttpRequestBase
        Public Overrides ReadOnly Property ApplicationPath As String = "/mdt"
        Public Overrides ReadOnly Property ServerVariables As Specialized.NameValueCollection = New Specialized.NameValueCollection
    End Class

    Private Class Response
        Inherits HttpResponseBase
        ''' <summary>
        ''' Returns the path unchanged, so the URLs compared are only what the helpers build.
        ''' </summary>
        Public Overrides Function ApplyAppPathModifier(virtualPath As String) As String
            Return virtualPath
        End Function
    End Class

    Private Class Context
        Inherits HttpContextBase
        Public Overrides ReadOnly Property Request As HttpRequestBase = New Request
        Public Overrides ReadOnly Property Response As HttpResponseBase = New Response
    End Class

    <Fact>
    Public Sub ViewHelpers_AssetUrlsAndCurrentAction()
        Dim routeData As New RouteData
        routeData.Values("controller") = "Computer"
        routeData.Values("action") = "Index"
        Dim url As New UrlHelper(New RequestContext(New Context, routeData))
        ' Each helper puts its file name under its own assets folder: images, stylesheets or
        ' scripts.
        Assert.Equal({"/mdt/assets/images/logo.png", "/mdt/assets/stylesheets/site.css", "/mdt/assets/scripts/app.js"},
                     {url.Image("logo.png"), url.Stylesheet("site.css"), url.Script("app.js")})

        Dim html As New HtmlHelper(New ViewContext With {.RouteData = routeData}, New ViewPage)
        Assert.True(html.IsCurrentAction("index", "computer"))
        ' IsCurrentAction takes the action first and the controller second. The first call shows
        ' that letter case is ignored; swapping the two arguments makes the result false.
        Assert.False(html.IsCurrentAction("Computer", "Index"))
    End Sub

    <Fact>
    Public Sub RenderSettingValue_MasksPasswordsAndNamesListEntries()
        Dim html As New HtmlHelper(New ViewContext, New ViewPage)
        ' A Password setting shows as six asterisks for "secret", while a Text setting shows its
        ' value as given.
        Assert.Equal("******", html.RenderSettingValue(New Settings_Category With {.Type = "Password"}, "secret"))
        Assert.Equal("plain", html.RenderSettingValue(New Settings_Category With {.Type = "Text"}, "plain"))

        Dim list As New List
        list.ListEntries.Add(New ListEntry With {.Value = "EN", .Text = "English"})
        list.ListEntries.Add(New ListEntry With {.Value = "DE", .Text = "German"})
        list.ListEntries.Add(New ListEntry With {.Value = "FR", .Text = "French"})
        ' The value "FR; EN;XX" is split at semicolons, with the spaces ignored. XX has no list
        ' entry and is dropped. The texts come out as "English; French", not in the value's
        ' FR-first order.
        Assert.Equal("English; French", html.RenderSettingValue(New Settings_Category With {.List = list}, "FR; EN;XX"))
    End Sub

    ''' <summary>
    ''' A computer needs one of asset tag, serial number, MAC address or UUID, and a MAC address
    ''' must be one the MAC helpers accept; the messages and labels come from the resources.
    ''' </summary>
    <Fact>
    Public Sub ComputerModel_ValidationAndLabels()
        Dim results As New List(Of ValidationResult)
        Dim computer As New ComputerDetailsModel With {.Description = "PC"}
        Assert.False(Validator.TryValidateObject(computer, New ValidationContext(computer, Nothing, Nothing), results, True))
        Assert.Equal({"Please enter at least one of asset tag, serial number, MAC address or UUID."}, results.Select(Function(r) r.ErrorMessage))

        results.Clear()
        computer.MacAddress = "00-11-22-33-44"
        Assert.False(Validator.TryValidateObject(computer, New ValidationContext(computer, Nothing, Nothing), results, True))
        ' Only the MAC message appears, so a malformed MAC address still counts as the identifier
        ' the first rule asks for.
        Assert.Equal({"MacAddress is not a valid MAC address."}, results.Select(Function(r) r.ErrorMessage))

        computer.MacAddress = "00-11-22-33-44-55"
        ' Six groups pass. Because the object is valid, nothing is added to results, which were
        ' not cleared.
        Assert.True(Validator.TryValidateObject(computer, New ValidationContext(computer, Nothing, Nothing), results, True))
        ' The display name for AssetTag comes from the resources, not from the property name.
        Assert.Equal("Asset tag", ModelMetadata.FromStringExpression("AssetTag", New ViewDataDictionary(computer)).GetDisplayName())
    End Sub

End Class
