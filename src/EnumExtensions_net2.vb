' Turns an enum value into display text: reflection looks up the member named by the value's text
' and returns that member's DescriptionAttribute text, falling back to the value's own name when
' no description is found.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.ComponentModel

Public Module EnumExtensions_net2

#Region "Enum description via EnumExtensions_net2"

       Public Function GetEnumerationDescription( _
        ByVal EnumerationValue As [Object]) As String

           ' A Nothing argument fails here with a NullReferenceException, before the enum check
           ' can raise its ArgumentException.
           Dim enumerationType As Type = EnumerationValue.[GetType]()

           If Not enumerationType.IsEnum Then
               Throw New ArgumentException("EnumerationValue must be of Enum type", "EnumerationValue")
           End If

           Dim Description As String = String.Empty

           'Tries to find a DescriptionAttribute for a potential friendly name
           'for the enum
           Dim memberInfo As MemberInfo() = enumerationType.GetMember(EnumerationValue.ToString())

           ' A value with no single named member, such as 5 or a combined Flags value "Read,
           ' Write", matches no member, so the empty array skips to the fallback.
           If memberInfo IsNot Nothing AndAlso memberInfo.Length > 0 Then
               Dim attrs As Object() = _
                   memberInfo(0).GetCustomAttributes(GetType(DescriptionAttribute), False)

               If attrs IsNot Nothing AndAlso attrs.Length > 0 Then
                   'Pull out the description value
                   Dim FoundAttribute As DescriptionAttribute = DirectCast(attrs(0), DescriptionAttribute)
                   Description = FoundAttribute.Description
               End If
           End If

           ' A DescriptionAttribute whose text is empty also falls back to the enum name.
           If String.IsNullOrEmpty(Description) Then
               Return EnumerationValue.ToString()
           Else
               Return Description
           End If
       End Function
#End Region

   End Module
