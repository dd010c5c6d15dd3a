' Defines plain data holders for card, credential and status records, two firewall enums, and
' wrappers over the Windows Firewall COM policy. Each firewall method creates its own
' HNetCfg.FwPolicy2 object and scans the whole rules collection, matching names with a
' case-sensitive ordinal comparison, so calls share no state and need no order. Enabling and
' disabling swallow any exception, while removal and the existence check let COM errors reach the
' caller.
Imports NetFwTypeLib

Public Partial Class LibFunctions
    Public Class StatusUpdate
        Public statusAddress As String
        Public status As String
    End Class
    Public Structure Card_Name
        Dim User_ID As Short
        Dim User_Name As String
    End Structure
    Public Structure Card_Alarm_Privileges
        Dim User_ID As Short
    End Structure
    Public Structure Card_Privileges
        Dim User_ID As Short
        Dim Master_Token As String
        Dim Subuser1 As String
        Dim Subuser2 As String
        Dim Subuser3 As String
        Dim Passcode As String
        Dim Area1 As String
        Dim Area2 As String
        Dim Area3 As String
        Dim Area4 As String
        Dim Area5 As String
        Dim Area6 As String
        Dim Area7 As String
        Dim Area8 As String
        Dim UserGroup As Short
    End Structure
    Public Structure VertX_Card_Type

        Dim FirstName As String
        Dim MiddleInital As String
        Dim LastName As String
        Dim Cardset As Integer
        Dim NoFmt As Integer
        Dim CardNumber As String
        Dim PIN As String
        Dim accessType As Integer
        Dim ID As Integer
        Dim Level1 As Integer
        Dim Level2 As Integer
        Dim Level3 As Integer
        Dim Level4 As Integer
        Dim Level5 As Integer
        Dim Level6 As Integer
        Dim Level7 As Integer
        Dim Level8 As Integer
        Dim extended As Integer
        Dim passback As Integer
        Dim pincmd As Integer

        Dim startDate As String ' same as activate start dates and times
        Dim StartTime As String
        Dim endDate As String
        Dim endTime As String

        Dim Escort As Integer
        Dim InElev As Integer
        Dim OutElev As Integer
        Dim deleted As Integer
    End Structure
    Public Structure Cred_Type
        Dim Activate_Date As String
        Dim De_Activate_Date As String
        Dim Facility_Code_Flag As Integer
        Dim Credential_Number As String
        Dim Facility_Code As Integer
        Dim Hot_Stamp_Number As Double
        Dim Re_Issue_Code As Integer
        Dim Status As Integer
    End Structure

    Public Enum FirewallDirection
        Inbound = 0
        Outbound = 1
    End Enum
    ''' <summary>
    ''' Members take their values from NET_FW_IP_PROTOCOL_, so converting one to Integer gives the
    ''' protocol number the firewall API expects.
    ''' </summary>
    Public Enum FirewallProtocol
        TCP = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP
        UDP = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_UDP
        ANY = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_ANY
    End Enum
#Region "Firewall Wrapper Functions"

    Public Sub EnableFirewallRule(ruleName As String)
        Try
            Dim firewallPolicy As INetFwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
            ' There is no early exit, so every rule sharing the name is enabled, not just the
            ' first.
            For Each Rule As NetFwTypeLib.INetFwRule In firewallPolicy.Rules
                If String.Equals(ruleName, Rule.Name) Then
                    Rule.Enabled = True
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DisableFirewallRule(ruleName As String)
        Try
            Dim firewallPolicy As INetFwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
            ' Like the enable loop, this disables every rule with the exact name; a name differing
            ' only in case is left untouched.
            For Each Rule As NetFwTypeLib.INetFwRule In firewallPolicy.Rules
                If String.Equals(ruleName, Rule.Name) Then
                    Rule.Enabled = False
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RemoveFirewallRule(ruleName As String)
        Dim dupCount As Integer = 0
        Dim firewallPolicy As INetFwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
        ' Matches are only counted here; removal happens afterwards, so the collection being
        ' enumerated is not changed inside this loop.
        For Each Rule As NetFwTypeLib.INetFwRule In firewallPolicy.Rules
            If String.Equals(ruleName, Rule.Name) Then
                dupCount = dupCount + 1
            End If
        Next

        ' Remove is called once per counted match, e.g. two rules named "X" give dupCount 2 and
        ' two removal calls; with no match the loop body never runs.
        For x As Integer = 1 To dupCount
            firewallPolicy.Rules.Remove(ruleName)
        Next
    End Sub

    Public Function FirewallRuleExists(ruleName As String) As Boolean
        Dim result As Boolean = False
        Dim firewallPolicy As INetFwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
        For Each Rule As NetFwTypeLib.INetFwRule In firewallPolicy.Rules
            If String.Equals(ruleName, Rule.Name) Then
                ' One match is enough, so the scan stops at the first rule with the exact name; an
                ' empty collection leaves the result False.
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

#End Region


End Class
