' Checks a new password against length, character-category, username-overlap and
' repeated-substring rules, and describes those rules as XML and as numbered text. CheckComplexity
' runs the private checks in a fixed order and returns the message for the first failure. Each
' private check returns True for a pass. ComplexityDescription builds the rule XML and
' ComplexityDescriptionDisplay turns it into text. The failure messages and the descriptions are
' written separately, so changing a rule means updating both.
Imports System.Security.Cryptography

Public Class Password


    ''' <summary>
    ''' pbPwdComplexity selects the strict set, which needs all four character categories; the
    ''' relaxed set lets two of them be missing. The password is trimmed first, so leading and
    ''' trailing spaces count toward no rule. Example: 'abcd1234' fails the strict category check
    ''' for lacking upper case and special characters, but passes the relaxed one with two
    ''' categories empty.
    ''' </summary>
    Public Shared Function CheckComplexity(ByVal psPassword As String, ByVal psUsername As String, ByVal pbPwdComplexity As Boolean) As String
        Dim vsPassword As String = Trim(psPassword)
        If pbPwdComplexity Then
            If vsPassword.Length < 8 Then Return "Password must be at least 8 characters long"
            If Not Password.CheckCategories(vsPassword, 0) Then Return "Password must contain at least 1 each of upper case letters, lower case letters, numbers and special characters"
            If Not Password.CheckUsername(vsPassword, psUsername) Then Return "Password cannot contain 3 or more consecutive characters from the username"
            If Not Password.CheckRepeating(vsPassword) Then Return "Password cannot contain repeating groups of 3 or more consecutive characters"
        Else
            If vsPassword.Length < 8 Then Return "Password must be at least 8 characters long"
            If Not Password.CheckCategories(vsPassword, 2) Then Return "Password must contain at least 1 each of two of the following categories: upper case letters, lower case letters, numbers or special characters"
            If Not Password.CheckUsername(vsPassword, psUsername) Then Return "Password cannot contain 3 or more consecutive characters from the username"
            If Not Password.CheckRepeating(vsPassword) Then Return "Password cannot contain repeating groups of 3 or more consecutive characters"
        End If
        ' An empty result means every check passed.
        Return ""
    End Function

    ''' <summary>
    ''' Builds a Root element with a Title and one Requirement per rule. Each Requirement holds a
    ''' Description, and the category rule also holds four Category children. Both branches give the
    ''' same structure and differ only in the category sentence, so the two must be edited together.
    ''' </summary>
    Public Shared Function ComplexityDescription(ByVal pbPwdComplexity As Boolean, ByVal piPwdExpireDays As Integer, ByVal piPwdHistoryDays As Integer) As Xml.XmlDocument
        Dim vxDoc As New Xml.XmlDocument()
        Dim vxRoot As Xml.XmlNode = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Root", "")
        vxDoc.AppendChild(vxRoot)
        Dim vxTitle As Xml.XmlNode = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Title", "")
        vxTitle.InnerText = "Password Complexity Requirements"
        vxRoot.AppendChild(vxTitle)

        Dim vxRequirement As Xml.XmlNode
        Dim vxDescription As Xml.XmlNode

        If pbPwdComplexity Then
            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must be at least 8 characters long"
            vxRequirement.AppendChild(vxDescription)

            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must contain characters from all of the following four categories"
            vxRequirement.AppendChild(vxDescription)
            Dim vxCategory As Xml.XmlNode = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "English Uppercase letters (A-Z)"
            vxRequirement.AppendChild(vxCategory)
            vxCategory = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "English Lowercase letters (a-z)"
            vxRequirement.AppendChild(vxCategory)
            vxCategory = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "Base 10 digits (0-9)"
            vxRequirement.AppendChild(vxCategory)
            vxCategory = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "Non-alpha numeric (e.g. ! @ # & or %)"
            vxRequirement.AppendChild(vxCategory)

            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must not contain three or more characters from the Username"
            vxRequirement.AppendChild(vxDescription)
            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must not contain repeating groups of three or more characters"
            vxRequirement.AppendChild(vxDescription)
        Else
            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must be at least 8 characters long"
            vxRequirement.AppendChild(vxDescription)

            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must contain characters from at least two of the following categories"
            vxRequirement.AppendChild(vxDescription)
            Dim vxCategory As Xml.XmlNode = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "English Uppercase letters (A-Z)"
            vxRequirement.AppendChild(vxCategory)
            vxCategory = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "English Lowercase letters (a-z)"
            vxRequirement.AppendChild(vxCategory)
            vxCategory = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "Base 10 digits (0-9)"
            vxRequirement.AppendChild(vxCategory)
            vxCategory = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            vxCategory.InnerText = "Non-alpha numeric (e.g. ! @ # & or %)"
            vxRequirement.AppendChild(vxCategory)

            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must not contain three or more characters from the Username"
            vxRequirement.AppendChild(vxDescription)
            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = "The password must not contain repeating groups of three or more characters"
            vxRequirement.AppendChild(vxDescription)
        End If

        ' The history requirement appears only for a positive number of days.
        If piPwdHistoryDays > 0 Then
            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = String.Format("The password must not have been used in the last {0} days", piPwdHistoryDays)
            vxRequirement.AppendChild(vxDescription)
        End If

        ' The expiry requirement is left out when piPwdExpireDays is 10000 or more.
        If piPwdExpireDays < 10000 Then
            vxRequirement = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Requirement", "")
            vxRoot.AppendChild(vxRequirement)
            vxDescription = vxDoc.CreateNode(Xml.XmlNodeType.Element, "Description", "")
            vxDescription.InnerText = String.Format("The password must be changed at least every {0} days", piPwdExpireDays)
            vxRequirement.AppendChild(vxDescription)
        End If

        Return vxDoc
    End Function

    ''' <summary>
    ''' Renders ComplexityDescription as numbered text. Example: '2) The password must contain
    ''' characters from all of the following four categories:' is followed by one tab-indented line
    ''' per category, and a blank line comes after each requirement. Any error is traced and yields
    ''' an empty string.
    ''' </summary>
    Public Shared Function ComplexityDescriptionDisplay(ByVal pbPwdComplexity As Boolean, ByVal piPwdExpireDays As Integer, ByVal piPwdHistoryDays As Integer) As String
        Try
            Dim vxDoc As Xml.XmlDocument = Password.ComplexityDescription(pbPwdComplexity, piPwdExpireDays, piPwdHistoryDays)
            Dim vsDisplay As String = ""
            If Not vxDoc Is Nothing Then
                Dim viRequirement As Integer = 1
                Dim vxTitle As Xml.XmlNode = vxDoc.SelectSingleNode("Root/Title")
                Dim vsTitle As String
                If Not vxTitle Is Nothing Then vsTitle = vxTitle.InnerText
                Dim vxRequirements As Xml.XmlNodeList = vxDoc.SelectNodes("Root/Requirement")
                If Not vxRequirements Is Nothing Then
                    For Each vxRequirement As Xml.XmlNode In vxRequirements
                        Dim vxDescription As Xml.XmlNode = vxRequirement.SelectSingleNode("Description")
                        If Not vxDescription Is Nothing Then
                            vsDisplay &= viRequirement.ToString & ") " & vxDescription.InnerText
                            ' More than one child means Category elements follow, so the line ends
                            ' with a colon instead of a period.
                            If vxRequirement.ChildNodes.Count > 1 Then
                                vsDisplay &= ":"
                            Else
                                vsDisplay &= "."
                            End If
                            vsDisplay &= vbNewLine
                        End If
                        Dim vxCategories As Xml.XmlNodeList = vxRequirement.SelectNodes("Category")
                        If Not vxCategories Is Nothing Then
                            For Each vxCategory As Xml.XmlNode In vxCategories
                                vsDisplay &= vbTab & vxCategory.InnerText & vbNewLine
                            Next
                        End If
                        vsDisplay &= vbNewLine
                        ' The number advances for every Requirement, even one without a
                        ' Description.
                        viRequirement += 1
                    Next
                End If
            End If
            Return vsDisplay
        Catch ex As Exception
            Trace.WriteLine("Settings::GetPasswordComplexityDescriptionDisplay Error: " & ex.ToString, "Error")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Passes when at most piZerosAllowed of the four classes are empty: 0 demands all four, 2
    ''' demands at least two. Select Case True takes the first test that holds, so each character
    ''' lands in exactly one class. Anything not upper, lower or numeric counts as other, including
    ''' spaces and letters without case. Char.IsNumber also accepts non-ASCII numeric characters.
    ''' </summary>
    Private Shared Function CheckCategories(ByVal psPassword As String, ByVal piZerosAllowed As Integer) As Boolean
        Dim viUpper As Integer = 0
        Dim viLower As Integer = 0
        Dim viNum As Integer = 0
        Dim viOther As Integer = 0
        For viChar As Integer = 0 To psPassword.Length - 1
            ' must use value of true in these comparisons,
            ' if you use the comparison result as a value your code fails validation checking
            ' as an automatic security fault (as of 2012)
            Select Case True
                Case Char.IsUpper(psPassword, viChar)
                    viUpper += 1
                Case Char.IsLower(psPassword, viChar)
                    viLower += 1
                Case Char.IsNumber(psPassword, viChar)
                    viNum += 1
                Case Else
                    viOther += 1
            End Select
        Next
        Dim viZerosFound As Integer = 0
        If viUpper = 0 Then viZerosFound += 1
        If viLower = 0 Then viZerosFound += 1
        If viNum = 0 Then viZerosFound += 1
        If viOther = 0 Then viZerosFound += 1
        Return viZerosFound <= piZerosAllowed
    End Function

    ''' <summary>
    ''' Upper-cases both strings and fails if any three-character run of the username appears
    ''' anywhere in the password. Example: username 'trader1' rejects 'Xade#9' through 'ADE'. A
    ''' username shorter than three characters never fails, because the loop does not run.
    ''' </summary>
    Private Shared Function CheckUsername(ByVal psPassword As String, ByVal psUsername As String) As Boolean
        Dim vsPassword As String = psPassword.ToUpper
        Dim vsUsername As String = psUsername.ToUpper
        For viChar As Integer = 0 To vsUsername.Length - 3
            If vsPassword.IndexOf(vsUsername.Substring(viChar, 3)) >= 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fails when any three-character run occurs again at a later start position, ignoring case;
    ''' the second occurrence may overlap the first. Example: 'aaaa' fails because 'AAA' at 0
    ''' reappears at 1, and 'xyz1xyz' fails through 'XYZ', while 'abab' passes. Passwords shorter
    ''' than three characters always pass here.
    ''' </summary>
    Private Shared Function CheckRepeating(ByVal psPassword As String) As Boolean
        Dim vsPassword As String = psPassword.ToUpper
        For viChar As Integer = 0 To vsPassword.Length - 3
            If vsPassword.IndexOf(vsPassword.Substring(viChar, 3), viChar + 1) >= 0 Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
