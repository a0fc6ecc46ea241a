Option Strict On

Imports System.Configuration

Namespace ArchiOffice

''' <summary>
''' This class reads database connection strings from the site configuration by provider or by entry
''' name.
''' </summary>
Public Class Connection

#Region "Private Fields"

    Private Shared ReadOnly _connStr As String
    Private Shared _ConnectionStringByProvider, _ConnectionStringByName As String

#End Region

#Region "Properties"

    Public Shared ReadOnly Property ConnectionString() As String
        Get
            ' Each read asks SQLNative for its value, and nothing is cached here.
            Return SQLNative.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' The setter stores a provider name, and the getter returns the matching connection string,
    ''' looking it up again on every read.
    ''' </summary>
    Public Shared Property ConnectionStringByProvider() As String
        Get
            Return GetConnectionStringByProvider(_ConnectionStringByProvider)
        End Get
        Set(ByVal value As String)
            _ConnectionStringByProvider = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores an entry name, and the getter returns that entry's connection string, or
    ''' Nothing if none matches.
    ''' </summary>
    Public Shared Property ConnectionStringByName() As String
        Get
            Return GetConnectionStringByName(_ConnectionStringByName)
        End Get
        Set(ByVal value As String)
            _ConnectionStringByName = value
        End Set
    End Property

#End Region

#Region "Class Methods, Functions, Shared Member"

    'This shared (or static) function recovers the connection string based on a given provider name in the web.config:
    'Namespace: System.Configuration
    'Dll: System.Configuration.dll
    Public Shared Function GetConnectionStringByProvider(ByVal providerName As String) As String

        ' Assume failure.
        Dim returnValue As String = Nothing

        ' Ask the ConfigurationManager for a collection 
        ' of ConnectionStringSettings from web.config.
        Dim settings As ConnectionStringSettingsCollection =
          ConfigurationManager.ConnectionStrings

        If (Not (settings) Is Nothing) Then

            ' Iterate through the collection of connections.
            For Each cs As ConnectionStringSettings In settings

                ' Look for the connection string based 
                ' on the provider in the connection string settings.
                If cs.ProviderName = providerName Then

                    ' Assign the appropriate provider based on the
                    ' provider name in the connection string settings.
                    returnValue = cs.ConnectionString

                    ' Look no further, we found what we 
                    ' were looking for.
                    Exit For

                End If

            Next cs

        End If

        ' This is Nothing when no entry matches or the collection is missing.
        Return returnValue

    End Function

    'This shared (or static) function recovers the connection string based on a given connectionstring name in the web.config:
    'Namespace: System.Configuration
    'Dll: System.Configuration.dll
    Public Shared Function GetConnectionStringByName(ByVal connectionStringName As String) As String

        ' Assume failure.
        Dim returnValue As String = Nothing

        ' Look for the name in the connectionStrings section.
        Dim settings As ConnectionStringSettings =
          ConfigurationManager.ConnectionStrings(connectionStringName)

        ' If found, return the connection string.
        If (Not (settings) Is Nothing) Then

            ' Only the first entry with this name is checked, and a missing name leaves the result
            ' as Nothing.
            returnValue = settings.ConnectionString

        End If

        Return returnValue

    End Function

#End Region


End Class

End Namespace
