' Stand-in for the outside Named random-name library, which can't be had here. It makes Count
' names from small built-in lists, Chinese (surname and given-name characters) or English (given
' names and surname), for the chosen sex, with a given name of MinV to MaxV, or Val, parts:
' characters in Chinese, given names in English. It does not honour checkbox_UsePopu,
' checkBox_RadomReplace with RepVal, Checkbox_ToTraditionalChiness, nor checkBox and radioButton
' with Select_Char_AtValue.
Imports System.Xml.Linq

''' <summary>
''' The settings of one generation, read from the root of LastNamed.xml: one element in the
''' namespace http://www.Author.com/randomnamed per setting, named as the window's control.
''' </summary>
Public Class RandomArgs
    Private Shared ReadOnly Ns As XNamespace = "http://www.Author.com/randomnamed"
    Public ReadOnly Count, MinLength, MaxLength As Integer
    Public ReadOnly English, Male, Female As Boolean

    Public Sub New(xe As XElement)
        Count = Number(xe, "Count")
        English = Flag(xe, "EnglishButton_1")
        Male = Flag(xe, "CheckSexy_2")
        Female = Flag(xe, "CheckSexy_3")
        If Not Flag(xe, "Checkbox_SetMaxValueOrMinValue") Then
            MinLength = 1
            MaxLength = If(English, 1, 2)
        ElseIf Flag(xe, "O_Length") Then
            MinLength = Number(xe, "Val")
            MaxLength = MinLength
        Else
            MinLength = Number(xe, "MinV")
            MaxLength = Number(xe, "MaxV")
        End If
    End Sub

    Private Shared Function Flag(xe As XElement, name As String) As Boolean
        Dim e As XElement = xe.Element(Ns + name)
        Return e IsNot Nothing AndAlso Boolean.Parse(e.Value)
    End Function

    Private Shared Function Number(xe As XElement, name As String) As Integer
        Return Integer.Parse(xe.Element(Ns + name).Value)
    End Function
End Class

Public Class Name
    Private Shared ReadOnly Rnd As New Random()
    Private Shared ReadOnly ChineseSurnames As String = "王李张刘陈杨赵黄周吴徐孙胡朱高林何郭马罗"
    Private Shared ReadOnly ChineseMale As String = "伟强磊军勇杰涛斌浩宇鹏峰刚龙辉"
    Private Shared ReadOnly ChineseFemale As String = "芳娜敏静丽艳娟霞燕玲婷雪琳颖慧"
    Private Shared ReadOnly EnglishSurnames As String() = {"Smith", "Johnson", "Williams", "Brown", "Jones", "Miller", "Davis", "Wilson", "Taylor", "Clark"}
    Private Shared ReadOnly EnglishMale As String() = {"James", "John", "Robert", "Michael", "William", "David", "Richard", "Thomas", "Charles", "Daniel"}
    Private Shared ReadOnly EnglishFemale As String() = {"Mary", "Patricia", "Linda", "Barbara", "Elizabeth", "Jennifer", "Susan", "Sarah", "Emily", "Anna"}

    Public Shared Function RandomInput(args As RandomArgs) As List(Of String)
        Dim names As New List(Of String)
        For n As Integer = 1 To args.Count
            Dim male As Boolean = If(args.Male, True, If(args.Female, False, Rnd.Next(2) = 0))
            Dim parts As New List(Of String)
            For p As Integer = 1 To Rnd.Next(args.MinLength, args.MaxLength + 1)
                If args.English Then
                    Dim list As String() = If(male, EnglishMale, EnglishFemale)
                    parts.Add(list(Rnd.Next(list.Length)))
                Else
                    Dim chars As String = If(male, ChineseMale, ChineseFemale)
                    parts.Add(chars(Rnd.Next(chars.Length)))
                End If
            Next
            If args.English Then
                parts.Add(EnglishSurnames(Rnd.Next(EnglishSurnames.Length)))
                names.Add(String.Join(" ", parts))
            Else
                names.Add(ChineseSurnames(Rnd.Next(ChineseSurnames.Length)) & String.Concat(parts))
            End If
        Next
        Return names
    End Function
End Class
