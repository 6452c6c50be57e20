Imports System.Data.SqlClient

Namespace Global.MyDBTools
    ''' <summary>
    ''' Holds ParameterCollection, a plain list of SqlParameter objects that DBSQLTool's query
    ''' methods accept.
    ''' </summary>
    Public Class DBBaseTool
        ''' <summary>SQL 參數集合</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class
End Namespace
