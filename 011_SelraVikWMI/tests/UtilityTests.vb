Imports System.Management
Imports SelraVik.WMI
Imports Xunit

''' <summary>
''' UtilityClass conversion rules and ConnectionManagerBase lookups, against the System.Management
''' stand-in's seeded site namespace.
''' </summary>
Public Class UtilityTests

    ''' <summary>
    ''' System is 5, so both the number 5 and the name "System" map to it.
    ''' </summary>
    Public Enum Kinds
        None = 0
        System = 5
    End Enum

    Public Class Rule
        Public Property RuleName As String
        Public Property ResourceID As Integer
    End Class

    ''' <summary>
    ''' Each property covers one conversion case. Missing has no matching WMI property, and Upper is
    ''' read-only.
    ''' </summary>
    Public Class Target
        Public Property Name As String
        Public Property Count As Integer
        Public Property Big As Integer
        Public Property Active As Integer
        Public Property Kind As Kinds
        Public Property Created As DateTime
        Public Property Tags As String()
        Public Property Blob As Byte()
        Public Property Rules As Rule()
        ''' <summary>
        ''' The default "kept" shows that a property with no matching WMI property is left
        ''' untouched.
        ''' </summary>
        Public Property Missing As String = "kept"
        Public ReadOnly Property Upper As String
            Get
                Return If(Name, "").ToUpper()
            End Get
        End Property
    End Class

    ''' <summary>ConnectionManagerBase bound to the site namespace, as a derived manager binds it.</summary>
    Private Class SiteConnection
        Inherits ConnectionManagerBase
        Sub New()
            ' Sets the base class's scope and connects it, so CreateInstance and the lookups below
            ' can run.
            _ManagementScope = New ManagementScope("\\sccm01\root\sms\site_PS1")
            _ManagementScope.Connect()
        End Sub
    End Class

    Private Shared Function NewRule(name As String, id As Integer, conn As ConnectionManagerBase) As ManagementBaseObject
        ' An empty instance of the class is made first, then the Rule's values are copied into it.
        Dim r As ManagementBaseObject = conn.CreateInstance("SMS_CollectionRuleDirect")
        UtilityClass.ConvertObjectToWMIObject(New Rule With {.RuleName = name, .ResourceID = id}, r)
        Return r
    End Function

    <Fact>
    Public Sub ConvertFromWMI_MapsTypesArraysEmbeddedObjectsAndDates()
        Dim conn As New SiteConnection
        Dim wmi = conn.CreateInstance("SMS_R_System")
        wmi("Name") = "WS-0042"
        wmi("Count") = 7UI
        ' 3000000000 is above Integer.MaxValue, so it cannot fit Target.Big.
        wmi("Big") = 3000000000UI
        wmi("Active") = True
        wmi("Kind") = 5UI
        ' DMTF date form: date and time digits, six fraction digits, then the UTC offset in
        ' minutes.
        wmi("Created") = "20130506223000.000000+000"
        wmi("Tags") = New String() {"a", "b"}
        wmi("Blob") = New Byte() {1, 2, 3}
        wmi("Rules") = New ManagementBaseObject() {NewRule("one", 1, conn), NewRule("two", 2, conn)}
        ' "Rule" is read only by the array conversion further down.
        wmi("Rule") = New ManagementBaseObject() {NewRule("three", 3, conn)}

        Dim t = CType(UtilityClass.ConvertFromWMI(wmi, GetType(Target)), Target)
        Assert.Equal("WS-0042", t.Name)
        Assert.Equal(7, t.Count)
        ' The out-of-range value maps to Nothing, so Big keeps its default 0 instead of throwing.
        Assert.Equal(0, t.Big)
        ' A Boolean True read into an Integer property gives 1.
        Assert.Equal(1, t.Active)
        Assert.Equal(Kinds.System, t.Kind)
        ' The date is compared in UTC, since the converted value may be in local time.
        Assert.Equal(New DateTime(2013, 5, 6, 22, 30, 0, DateTimeKind.Utc), t.Created.ToUniversalTime())
        Assert.Equal({"a", "b"}, t.Tags)
        Assert.Equal(New Byte() {1, 2, 3}, t.Blob)
        ' Each embedded object is itself converted to a Rule.
        Assert.Equal({"one", "two"}, t.Rules.Select(Function(r) r.RuleName).ToArray())
        Assert.Equal(2, t.Rules(1).ResourceID)
        Assert.Equal("kept", t.Missing)
        ' An array target is read from the property named after its element type.
        Assert.Equal({"three"}, CType(UtilityClass.ConvertFromWMI(wmi, GetType(Rule())), Rule()).Select(Function(r) r.RuleName).ToArray())
        ' A Nothing object converts to Nothing.
        Assert.Null(UtilityClass.ConvertFromWMI(Nothing, GetType(Target)))
    End Sub

    <Fact>
    Public Sub MapValueFromWMI_ConversionRules()
        Assert.Equal(5, UtilityClass.MapValueFromWMI(5UI, GetType(Integer)))
        Assert.Equal(5UI, UtilityClass.MapValueFromWMI(5UI, GetType(UInteger)))
        ' UInteger.MaxValue does not fit an Integer and gives Nothing.
        Assert.Null(UtilityClass.MapValueFromWMI(UInteger.MaxValue, GetType(Integer)))
        Assert.Equal(Kinds.System, UtilityClass.MapValueFromWMI("System", GetType(Kinds)))
        ' A name the enum does not define comes back unchanged as a string.
        Assert.Equal("Other", UtilityClass.MapValueFromWMI("Other", GetType(Kinds)))
        Assert.Equal(0, UtilityClass.MapValueFromWMI(False, GetType(Integer)))
        Assert.Equal(True, UtilityClass.MapValueFromWMI(True, GetType(Boolean)))
        ' Text that cannot be read as a date gives Nothing.
        Assert.Null(UtilityClass.MapValueFromWMI("not a date", GetType(DateTime)))
    End Sub

    <Fact>
    Public Sub ConvertObjectToWMIObject_WritesDmtfDatesAndSkipsArraysAndReadOnly()
        Dim conn As New SiteConnection
        Dim wmi As ManagementBaseObject = conn.CreateInstance("SMS_R_System")
        ' Count already holds a UInteger, and the 9 written into it is read back as 9UI.
        wmi("Count") = 1UI
        Dim source As New Target With {.Name = "pc", .Count = 9, .Created = New DateTime(2013, 5, 6, 22, 30, 0, DateTimeKind.Utc), .Tags = {"x"}}
        UtilityClass.ConvertObjectToWMIObject(source, wmi)
        Assert.Equal("pc", wmi("Name"))
        Assert.Equal(9UI, wmi("Count"))
        ' The UTC DateTime is written in DMTF form with a +000 offset.
        Assert.Equal("20130506223000.000000+000", wmi("Created"))
        ' Array properties are skipped, so Tags stays Nothing although the source holds {"x"}.
        Assert.Null(wmi("Tags"))
        Assert.Null(wmi("Upper"))
    End Sub

    <Fact>
    Public Sub IsSiteControlClass_ByPrefix()
        ' The prefix check ignores case.
        Assert.True(UtilityClass.IsSiteControlClass("sms_sci_Component"))
        Assert.True(UtilityClass.IsSiteControlClass("SMS_SII_Something"))
        Assert.False(UtilityClass.IsSiteControlClass("SMS_Site"))
        Dim conn As New SiteConnection
        ' The overload taking a fetched object judges it by its class name.
        Assert.True(UtilityClass.IsSiteControlClass(conn.GetInstance("SMS_SCI_SiteDefinition.FileType=2,ItemName=""Site Definition"",ItemType=""Site Definition"",SiteCode=""PS1""")))
        Assert.Throws(Of ArgumentNullException)(Function() UtilityClass.IsSiteControlClass(CType(Nothing, String)))
    End Sub

    <Fact>
    Public Sub ConnectionManagerBase_InstancesClassesAndMethods()
        Dim conn As New SiteConnection
        ' A path that finds no instance gives Nothing rather than an exception.
        Assert.Equal("Selravik Central", conn.GetInstance("SMS_Site.SiteCode='PS1'")("SiteName"))
        Assert.Null(conn.GetInstance("SMS_Site.SiteCode='ZZZ'"))
        Assert.Throws(Of ArgumentNullException)(Function() conn.GetClassObject(""))

        ' "Unknown" is not a parameter of the method, and the call still succeeds.
        Dim params As New Dictionary(Of String, Object) From {{"TargetSiteCode", "PS1"}, {"ParentSiteCode", "SS1"}, {"Unknown", 1}}
        ' With PS1 as target and SS1 as parent the result is False; with the codes changed as
        ' below it is True.
        Assert.Equal(False, conn.ExecuteMethod("SMS_Site", "VerifyNoLoops", params)("Result"))
        params("ParentSiteCode") = "PS2"
        params("TargetSiteCode") = "SS1"
        Assert.Equal(True, conn.ExecuteMethod("SMS_Site", "VerifyNoLoops", params)("Result"))
        ' Calling a method the class lacks throws ManagementException.
        Assert.Throws(Of ManagementException)(Function() conn.ExecuteMethod("SMS_Site", "NoSuchMethod"))

        ' CObj selects the overload taking an object, which copies the fetched instance. Given a
        ' string through the same overload, it throws ArgumentException.
        Dim copy = conn.CreateInstance(CObj(conn.GetInstance("SMS_Site.SiteCode='PS2'")))
        Assert.Equal("Selravik Branch", copy("SiteName"))
        Assert.Throws(Of ArgumentException)(Function() conn.CreateInstance(CObj("SMS_Site")))
    End Sub
End Class
