' Stand-in for WMI (System.Management), which Mono does not implement, and for the laptop firmware's
' WMI object, class INVEDU_FwService (instance ACPI\PNP0C14\IEFS_0 in root\WMI), which this machine
' lacks. Only what the service calls. Each firmware call appends one line to INVEDU_FwService.log in
' the temp folder: the method's name and its in-parameters as name=value.
Namespace Global.System.Management

    Public Class ObjectGetOptions
    End Class

    Public Class InvokeMethodOptions
    End Class

    Public Class ManagementException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementBaseObject
        Private ReadOnly properties As New Dictionary(Of String, Object)

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                Return GetPropertyValue(propertyName)
            End Get
            Set(ByVal value As Object)
                SetPropertyValue(propertyName, value)
            End Set
        End Property

        Public Function GetPropertyValue(ByVal propertyName As String) As Object
            If Not properties.ContainsKey(propertyName) Then Throw New ManagementException("Not found")
            Return properties(propertyName)
        End Function

        Public Sub SetPropertyValue(ByVal propertyName As String, ByVal propertyValue As Object)
            properties(propertyName) = propertyValue
        End Sub

        ' The pairs as " name=value", a nested object as its own pairs.
        Friend Function Describe() As String
            Dim text As String = ""
            For Each pair In properties
                If TypeOf pair.Value Is ManagementBaseObject Then
                    text &= CType(pair.Value, ManagementBaseObject).Describe()
                Else
                    text &= " " & pair.Key & "=" & Convert.ToString(pair.Value)
                End If
            Next
            Return text
        End Function
    End Class

    Public Class ManagementObject
        ''' <summary>
        ''' Ignores scope, path and options in this stub, where the real ManagementObject binds to
        ''' the WMI object that they name.
        ''' </summary>
        Public Sub New(ByVal scope As String, ByVal path As String, ByVal options As ObjectGetOptions)
        End Sub

        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            Dim inParameters As New ManagementBaseObject
            If methodName = "FLControl" Then
                inParameters.SetPropertyValue("Key", Nothing)
            ElseIf methodName = "FLMessage" Then
                inParameters.SetPropertyValue("Param", Nothing)
            ElseIf methodName <> "SystemInfo" Then
                Throw New ManagementException("Invalid method")
            End If
            Return inParameters
        End Function

        ''' <summary>
        ''' Calls no firmware in this stub: the out-parameters are fixed, holding empty nested
        ''' objects or a Nothing value, whereas real WMI returns what the method itself returns.
        ''' </summary>
        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As InvokeMethodOptions) As ManagementBaseObject
            Dim outParameters As New ManagementBaseObject
            Select Case methodName
                Case "SystemInfo"
                    outParameters.SetPropertyValue("BiosInfo", New ManagementBaseObject)
                Case "FLControl"
                    Dim param As New ManagementBaseObject
                    param.SetPropertyValue("ActionNo", Nothing)
                    outParameters.SetPropertyValue("Param", param)
                Case "FLMessage"
                    outParameters.SetPropertyValue("RetParam", New ManagementBaseObject)
                Case Else
                    Throw New ManagementException("Invalid method")
            End Select
            IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "INVEDU_FwService.log"),
                methodName & If(inParameters Is Nothing, "", inParameters.Describe()) & Environment.NewLine)
            Return outParameters
        End Function
    End Class

End Namespace
