Imports Sage.BI.Data.MemoryDB
Imports Sage.BI.DiagnosticLogger
Imports ADO = ADODB
Imports System.Runtime.InteropServices
Imports Sage.BI.PreBIAppsCommon


''' <summary>
''' This class is designed to run gracefully within a controlled environment. Therefore properties and
''' methods are designed to throw errors rather than return with error. The Log function of the RDA passes
''' a flag to indicate that we are inside the controller and it is Ok to throw errors. Callers outside 
''' of the controller should wrap calls to this class in try catch error handlers.
''' </summary>
''' <remarks></remarks>
Class XMLSELECTQueryProcessor

    ''' <summary>
    ''' Replacements run in array order, each on the result of the previous one, so text inserted
    ''' earlier can be replaced again by a later variable. specialVariableValues needs at least as
    ''' many entries as specialVariables. If either array is Nothing, no replacement happens. For
    ''' example, "{1}.AccountNumber" with values {"4000"} gives "4000".
    ''' </summary>
    Private Shared Function ReplaceSpecialVariablesWithValues(ByVal value As String, ByVal specialVariables() As String, ByVal specialVariableValues() As String)
        ' Purpose: if any variable mapped specified with specialVariables[i], replace it with the value specialVariableValues[i]
        ' Account:	{1}.AccountNumber; needs to be replaced with account number
        ' Algorithm:
        ' 1. for each entry in specialVariables, call Replace method with: value.Replace(specialVariables[i], specialVariableValues[i])
        ' 2. return value
        Dim returnValue As String = value
        If Not specialVariables Is Nothing AndAlso Not specialVariableValues Is Nothing Then
            For i As Integer = 0 To specialVariables.Length - 1
                returnValue = returnValue.Replace(specialVariables(i), specialVariableValues(i))
            Next
        End If
        Return returnValue
    End Function


    ''' <summary>
    ''' Execute
    ''' </summary>
    ''' <param name="xmlQuery"></param>
    ''' <param name="memdb"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The expectation is that the config query must be a valid query which will be executed by the IMDB
    ''' </remarks>
    Public Shared Function Execute(ByVal xmlQuery As Sage.BI.ExcelFunctions.Configuration.ConfigQuery, ByVal memdb As Database, ByVal specialVariables() As String, ByVal specialVariableValues() As String) As IResultSet
        ' First Version only considers simple query where one table is accessed
        Dim eq As ICONDITIONEQUALS

        Dim s As ISELECT = memdb.SELECT
        ' DISTINCT applies only when the text is "TRUE" in any case; anything else or a missing
        ' value leaves it off.
        If xmlQuery.SELECTCONFIG.DISTINCT IsNot Nothing AndAlso xmlQuery.SELECTCONFIG.DISTINCT.ToUpper() = "TRUE" Then
            s = s.DISTINCT
        End If

        ' A non-numeric, zero or negative TOPN means no row limit.
        If xmlQuery.SELECTCONFIG.TOPN IsNot Nothing Then
            Dim nTopN As Integer = 0
            If Integer.TryParse(xmlQuery.SELECTCONFIG.TOPN, nTopN) Then
                If nTopN > 0 Then
                    s = s.TOP(nTopN)
                End If
            End If
        End If

        ' Add column to select
        Dim sc As ISELECTCOLUMNALIAS = s.COLUMN(xmlQuery.SELECTColumns(0).Name).AS(If(String.IsNullOrEmpty(xmlQuery.SELECTColumns(0).AliasName), xmlQuery.SELECTColumns(0).Name, IntegratedStringResourceTable.ReplaceTemplateStringResourceID(xmlQuery.SELECTColumns(0).AliasName)))
        For i As Integer = 1 To xmlQuery.SELECTColumns.Length - 1
            sc = sc.COLUMN(xmlQuery.SELECTColumns(i).Name).AS(If(String.IsNullOrEmpty(xmlQuery.SELECTColumns(i).AliasName), xmlQuery.SELECTColumns(i).Name, IntegratedStringResourceTable.ReplaceTemplateStringResourceID(xmlQuery.SELECTColumns(i).AliasName)))
        Next

        ' Add source
        Dim f As IFROM = sc.FROM(xmlQuery.FROM.TableName)

        ' Add Where clause if included
        If Not xmlQuery.WHEREConditions Is Nothing AndAlso xmlQuery.WHEREConditions.Length > 0 Then
            ' When OnlyIfISNOTEMPTY is present, ONLYIF receives whether that text, with special
            ' variables replaced, is nonempty. An empty string, as opposed to Nothing, passes False.
            If xmlQuery.WHEREConditions(0).OnlyIfISNOTEMPTY IsNot Nothing Then
                eq = f.WHERE.ONLYIF(Not String.IsNullOrEmpty(CStr(ReplaceSpecialVariablesWithValues(xmlQuery.WHEREConditions(0).OnlyIfISNOTEMPTY, specialVariables, specialVariableValues)))).COLUMN(xmlQuery.WHEREConditions(0).ColumnName).EQUALSTO(ReplaceSpecialVariablesWithValues(xmlQuery.WHEREConditions(0).Value, specialVariables, specialVariableValues))
            Else
                eq = f.WHERE.COLUMN(xmlQuery.WHEREConditions(0).ColumnName).EQUALSTO(ReplaceSpecialVariablesWithValues(xmlQuery.WHEREConditions(0).Value, specialVariables, specialVariableValues))
            End If
            ' Conditions are joined only with AND, and each one is an equality test.
            For i As Integer = 1 To xmlQuery.WHEREConditions.Length - 1
                If xmlQuery.WHEREConditions(i).OnlyIfISNOTEMPTY IsNot Nothing Then
                    eq = eq.AND.ONLYIF(Not String.IsNullOrEmpty(CStr(ReplaceSpecialVariablesWithValues(xmlQuery.WHEREConditions(i).OnlyIfISNOTEMPTY, specialVariables, specialVariableValues)))).COLUMN(xmlQuery.WHEREConditions(i).ColumnName).EQUALSTO(ReplaceSpecialVariablesWithValues(xmlQuery.WHEREConditions(i).Value, specialVariables, specialVariableValues))
                Else
                    eq = eq.AND.COLUMN(xmlQuery.WHEREConditions(i).ColumnName).EQUALSTO(ReplaceSpecialVariablesWithValues(xmlQuery.WHEREConditions(i).Value, specialVariables, specialVariableValues))
                End If
            Next
            ' The chain is executed from its last condition.
            Return eq.Execute()
        End If
        Return f.Execute()
    End Function



End Class
