Imports System.Data.SqlClient
Imports System.Globalization
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>The entities of the type (4: stores).</summary>
        Public Shared Function SimpleListByEntityTypeID(ByVal entityTypeID As Integer) As SimpleEntityList
            ' Hands over to the private two-argument overload with False, which the query receives
            ' as @OnlineOnly.
            Return ListByEntityTypeID(entityTypeID, False)
        End Function

        Private Shared Function ListByEntityTypeID(ByVal entityTypeID As Integer, ByVal onlineOnly As Boolean) As SimpleEntityList
            Dim list As New SimpleEntityList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECEntity_ListByEntityTypeID", Nothing, "@EntityTypeID", entityTypeID, "@OnlineOnly", onlineOnly).Rows
                ' Only EntityID and the name are set on each SimpleEntity. A DBNull name becomes
                ' an empty string through ToString.
                list.Add(New SimpleEntity With {.EntityID = row("EntityID"), .Entity = row("Entity").ToString()})
            Next
            Return list
        End Function

        ''' <summary>
        ''' Returns Nothing when the query finds no row; otherwise only the first row is read. The
        ''' optional transaction lets the read run inside a caller's open transaction and see its
        ''' uncommitted changes.
        ''' </summary>
        Public Shared Function GetEntityByEntityID(ByVal entityID As Long, Optional ByVal transaction As SqlTransaction = Nothing) As Entity
            Dim rows = ServicesDb.Query("qryRENVATECEntity_GetByEntityID", transaction, "@EntityID", entityID).Rows
            If rows.Count = 0 Then Return Nothing
            ' TimeZoneID and Culture go through ToString, so DBNull values become empty strings
            ' rather than Nothing. GetEntityCulture treats an empty string as "no culture".
            Return New Entity With {.EntityID = entityID, .Entity = rows(0)("Entity").ToString(), .TimeZoneID = rows(0)("TimeZoneID").ToString(), .Culture = rows(0)("Culture").ToString()}
        End Function

        Public Shared Function GetEntityCulture(ByVal entityID As Long) As CultureInfo
            ' The null-conditional yields Nothing when no entity is found.
            Dim culture = GetEntityByEntityID(entityID)?.Culture
            ' Falls back to the thread's current culture when the name is Nothing or empty. A name
            ' that .NET does not recognise makes the CultureInfo constructor throw instead.
            Return If(String.IsNullOrEmpty(culture), CultureInfo.CurrentCulture, New CultureInfo(culture))
        End Function
    End Class
End Namespace
