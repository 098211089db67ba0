Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Public Class SCCM2007Entities
    Inherits DbContext

#Region "Constructor"
    ' You can use the DefaultConnection string if the database name
    ' is the same as the namespace.
    ' Otherwise please find connection string inf web.config
    Public Sub New()
        MyBase.New("name=SCCM2007Entities")
    End Sub

    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub
#End Region

#Region "DbContext"
    Protected Overrides Sub OnModelCreating(modelBuilder As System.Data.Entity.DbModelBuilder)
        ' Keeps Entity Framework from creating or checking an EdmMetadata table in the existing
        ' database.
        modelBuilder.Conventions.Remove(Of IncludeMetadataConvention)()

        ' Every program must belong to exactly one package, joined through v_Program.PackageID;
        ' v_Package.v_Programs is the reverse side.
        modelBuilder.Entity(Of v_Package) _
            .HasMany(Function(p) p.v_Programs) _
            .WithRequired(Function(c) c.v_Package) _
            .HasForeignKey(Function(c) c.PackageID)

    End Sub
#End Region

#Region "Entities"
    Public Property v_Package As DbSet(Of v_Package)
    Public Property v_Program As DbSet(Of v_Program)

#End Region

End Class
