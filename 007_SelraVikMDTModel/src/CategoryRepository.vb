' Manages Category rows and their link rows in Categories_Groups and Settings_Categories through
' one shared MDTEntities context. Every write method calls SaveChanges before it returns. Delete
' depends on Get(CategoryID) eager-loading the link rows, so it can remove them together with the
' category in a single save.
Imports System.Diagnostics
Imports System.Collections.Generic
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Linq.Expressions
Imports System.Linq
Imports System.Data.EntityClient
Imports System.Data.Common

Public Class CategoryRepository

    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)

        Try
            If (ConnectionString <> "") Then
                logger.Debug("Creating new CategoryRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate CategoryRepository.")
            End If
        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
    End Sub


    Public Sub New(ByVal MDTContext As MDTEntities)

        Try
            If (MDTContext IsNot Nothing) Then
                logger.Debug("Creating new CategoryRepository")

                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate CategoryRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub


    Public Function [Get]() As IQueryable(Of Category)

        Return context.Categories
    End Function


    Public Function [Get](ByVal CategoryID As Integer) As Category

        ' Loads the group links, the setting links and each setting link's List in one query, so
        ' Delete can walk them without further loads. Returns Nothing for an unknown ID.
        Return context.Categories. _
            Include("Categories_Groups"). _
            Include("Settings_Categories"). _
            Include("Settings_Categories.List"). _
            FirstOrDefault(Function(c) c.ID = CategoryID)
    End Function


    Public Function GetAvailable(ByVal GroupID As Integer) As List(Of Category)

        ' Computes a set difference: all categories minus those linked to GroupID. For example,
        ' with categories 1, 2 and 3 and group 5 linked to 2, the result is 1 and 3. ToList runs
        ' the query.
        Return (From c In context.Categories).Except( _
               (From g In context.Categories_Groups
                      Where g.GroupID = GroupID
                      Select g.Category)).ToList


    End Function


    Public Function Add(ByVal Name As String, ByVal Description As String) As Category

        Dim newCat As Category = Nothing

        ' An empty Name returns Nothing. An existing name returns that category unchanged,
        ' ignoring the new Description.
        If (Name <> "") Then
            Dim exCat = context.Categories. _
                FirstOrDefault(Function(c) c.Name = Name)

            If Not exCat Is Nothing Then
                newCat = (exCat)

            Else
                newCat = New Category
                newCat.Name = Name
                newCat.Description = Description

                context.Categories.AddObject(newCat)

                context.SaveChanges()
            End If
        End If

        Return newCat

    End Function


    Public Sub Update(ByVal CategoryID As Integer, ByVal Name As String, ByVal Description As String)

        ' IDs of zero or below, empty names and unknown IDs all leave the store untouched.
        If CategoryID > 0 AndAlso Name <> "" Then
            Dim ExCat = context.Categories. _
                FirstOrDefault(Function(c) c.ID = CategoryID)

            If ExCat IsNot Nothing Then
                If ExCat.Name <> Name Then
                    ExCat.Name = Name
                End If

                ' VB treats Nothing and "" as equal here, so swapping one for the other is not
                ' written.
                If ExCat.Description <> Description Then
                    ExCat.Description = Description
                End If

                context.SaveChanges()
            End If
        End If

    End Sub

    Public Sub Delete(ByVal CategoryID As Integer)

        Dim Category = [Get](CategoryID)

        If Category IsNot Nothing Then
            ' Iterates over a ToList copy, because deleting a link entity removes it from the
            ' navigation collection during the loop.
            For Each item In Category.Categories_Groups.ToList
                context.DeleteObject(item)
            Next
            For Each item In Category.Settings_Categories.ToList
                context.DeleteObject(item)
            Next

            ' The links are marked for deletion before the category, and a single SaveChanges
            ' commits all of them.
            context.DeleteObject(Category)

            context.SaveChanges()
        End If

    End Sub

End Class
