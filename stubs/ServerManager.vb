' Stand-in for Microsoft.Web.Administration (IIS can't run here). The application pools and
' their states are read from a JSON file such as {"DefaultAppPool": "Started"}, named by the
' environment variable IIS_POOLS (default: pools.json in the working folder); Start and Stop
' write the new state back to it.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace Microsoft.Web.Administration

    Public Enum ObjectState
        Starting
        Started
        Stopping
        Stopped
        Unknown
    End Enum

    Public Class ServerManager
        Implements IDisposable

        Private Shared ReadOnly Property PoolsFile As String
            Get
                Return If(Environment.GetEnvironmentVariable("IIS_POOLS"), "pools.json")
            End Get
        End Property

        Friend Shared Function ReadPools() As Dictionary(Of String, ObjectState)
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, ObjectState))(File.ReadAllText(PoolsFile))
        End Function

        Friend Shared Sub WriteState(name As String, state As ObjectState)
            Dim pools = ReadPools()
            pools(name) = state
            File.WriteAllText(PoolsFile, JsonConvert.SerializeObject(pools, New StringEnumConverter()))
        End Sub

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
            Get
                Dim result As New ApplicationPoolCollection()
                For Each pool In ReadPools()
                    result.Add(New ApplicationPool With {.Name = pool.Key, .State = pool.Value})
                Next
                Return result
            End Get
        End Property

        ''' <summary>Nothing to release: the pools file is read and written on each call.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ApplicationPoolCollection
        Inherits KeyedCollection(Of String, ApplicationPool)

        Protected Overrides Function GetKeyForItem(item As ApplicationPool) As String
            Return item.Name
        End Function
    End Class

    Public Class ApplicationPool
        Public Property Name As String
        Public Property State As ObjectState

        Public Sub Start()
            ServerManager.WriteState(Name, ObjectState.Started)
            State = ObjectState.Started
        End Sub

        Public Sub [Stop]()
            ServerManager.WriteState(Name, ObjectState.Stopped)
            State = ObjectState.Stopped
        End Sub
    End Class

End Namespace
