Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Public Class SCCM2012Entities
    Inherits DbContext

#Region "Constructor"
    ' You can use the DefaultConnection string if the database name
    ' is the same as the namespace.
    ' Otherwise please find connection string inf web.config
    Public Sub New()
        MyBase.New("name=SCCM2012Entities")
    End Sub

    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub
#End Region

#Region "DbContext"
    Protected Overrides Sub OnModelCreating(modelBuilder As System.Data.Entity.DbModelBuilder)
        ' Removing this convention keeps Entity Framework from creating or checking an EdmMetadata
        ' table in the existing database.
        modelBuilder.Conventions.Remove(Of IncludeMetadataConvention)()
        ' Without this mapping the pluralizing naming convention would look for a table named
        ' v_ApplicationAssignments.
        modelBuilder.Entity(Of v_ApplicationAssignment).ToTable("v_ApplicationAssignment")

    End Sub
#End Region

#Region "Entities"
        Public Property v_ApplicationAssignments As DbSet(Of v_ApplicationAssignment)
#End Region

End Class
