Imports System.Reflection

''' <summary>
''' Maps enum members to their Description attribute text and back, falling back to the member
''' name.
''' </summary>
Public Module EnumHelper
    ''' <summary>
    ''' Gets the description of an Enumeration if it has been decorated with a Description extension, or our conventional ToString method for enums always works.
    ''' </summary>
    ''' <param name="value">The value of enum for which the description is required</param>
    ''' <returns>The description from the Description Attribute or Enumeration value.</returns>
    ''' <remarks>
    ''' <para>To return the enum description for <see cref="MyEnum"/> where 
    ''' <code>Public ENum MyEnum
    '''     <Description("describing MyEnum.List")>List
    '''     <Description("describing MyEnum.Item")>Item
    ''' End Enum</code>
    ''' <code>Console.Writeline(GetEnumDescription(MyEnum.List))</code>describing MyEnum.List
    ''' </para>
    ''' </remarks>
    Public Function GetEnumDescription(ByVal value As [Enum]) As String
        ' extract the description attribute value
        Dim attribute As Global.System.ComponentModel.DescriptionAttribute = value.GetType().GetField(value.ToString()).GetCustomAttribute(Of Global.System.ComponentModel.DescriptionAttribute)(False)
        ' Members without a Description attribute are described by their name.
        If Not IsNothing(attribute) Then
            Return attribute.Description
        Else
            Return value.ToString()
        End If
    End Function

    ''' <summary>
    ''' Given a value of an enumeration, return the corresponding enum
    ''' </summary>
    ''' <typeparam name="T">Return Datatype</typeparam>
    ''' <param name="description">Text corresponding to the value of an enumeration</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumFromDescriptionAttribute(Of T)(
            ByVal description As String
            ) As T
        Dim enumType As Type = GetType(T)

        ' Throws InvalidOperationException when T is not an enum.
        If Not enumType.IsEnum Then
            Throw New InvalidOperationException
        End If

        For Each field In enumType.GetFields()
            Dim descriptionAttr As Global.System.ComponentModel.DescriptionAttribute =
                    TryCast(Attribute.GetCustomAttribute(field,
                    GetType(Global.System.ComponentModel.DescriptionAttribute)),
                    Global.System.ComponentModel.DescriptionAttribute)

            ' A member with a Description is matched only by that text, never by its name. The
            ' comparison is case-sensitive under the default Option Compare Binary, and the
            ' first matching field wins.
            If descriptionAttr IsNot Nothing Then
                If descriptionAttr.Description = description Then
                    Return CType(field.GetValue(Nothing), T)
                End If
            Else
                If field.Name = description Then
                    Return CType(field.GetValue(Nothing), T)
                End If
            End If
        Next

        ' Returning Nothing yields the default of T, which for an enum is the value 0 whether
        ' or not a member has that value.
        Return Nothing ' could throw an exception
    End Function
End Module
