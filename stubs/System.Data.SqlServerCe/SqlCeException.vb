' Stands in for SQL Server Compact's exceptions (System.Data.SqlServerCe).
Imports System.Data.Common

Namespace System.Data.SqlServerCe

    ''' <summary>An error reported by the database engine.</summary>
    Public Class SqlCeException
        Inherits DbException

        Private mNativeError As Integer

        Friend Sub New(ByVal message As String, ByVal nativeError As Integer)
            MyBase.New(message)
            mNativeError = nativeError
        End Sub

        ''' <summary>The engine's error number.</summary>
        Public ReadOnly Property NativeError As Integer
            Get
                Return mNativeError
            End Get
        End Property

    End Class

    ''' <summary>The file is not a database in a format this engine reads.</summary>
    Public Class SqlCeInvalidDatabaseFormatException
        Inherits SqlCeException

        Friend Sub New(ByVal message As String)
            MyBase.New(message, 25017)
        End Sub

    End Class

End Namespace
