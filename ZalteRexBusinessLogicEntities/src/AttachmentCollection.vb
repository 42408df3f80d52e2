Imports System

''' <summary>
''' Represents a collection of attachments.
''' </summary>
Public Class AttachmentCollection
    Inherits EntityCollection

    ''' <summary>
    ''' These hold the parent values so they can be pushed to every attachment in the
    ''' collection.
    ''' </summary>
    Private _type As Attachment.ParentTypeEnum
    Private _prid As Integer

    ''' <summary>
    ''' Gets or sets the ID of the parent.
    ''' </summary>
    ''' <returns>Integer id of the parent object.</returns>
    Public Property ParentID() As Integer
        Get
            Return _prid
        End Get
        Set(ByVal Value As Integer)
            ' Only the attachments present now get the new ParentID. Ones added later keep
            ' their own until this is set again.
            _prid = Value
            For Each objAttachment As Attachment In Me
                objAttachment.ParentID = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Gets or sts the type of parent.
    ''' </summary>
    ''' <returns>Type of the parent.</returns>
    Public Property ParentType() As Attachment.ParentTypeEnum
        Get
            Return _type
        End Get
        Set(ByVal Value As Attachment.ParentTypeEnum)
            _type = Value
            For Each objAttachment As Attachment In Me
                objAttachment.ParType = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Parameterized constructor.
    ''' </summary>
    ''' <param name="parID">ID of the parent.</param>
    ''' <param name="parType">Type of the parent.</param>
    Public Sub New(ByVal parID As Integer, _
        ByVal parType As Attachment.ParentTypeEnum)
        ' The collection is empty at this point, so the setters only store the fields.
        ParentID = parID
        ParentType = parType
    End Sub

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the attachment based on the filename
    ''' given.
    ''' </summary>
    ''' <param name="astrFN">The file name of the attachment</param>
    ''' <returns>
    ''' Attachment object if found it the 
    ''' collection, else returns null (for v.1.1).
    ''' </returns>
    ''' <remarks>
    ''' Normal filename is of the type: wood313.txt
    ''' So, the function would return the first attachment
    ''' of the name given. This is for use in Release v.1.1
    ''' for search. For version 2.0, the filename is a 
    ''' string of the kind: C:\windows\ with filename as 
    ''' enclosure.txt
    ''' </remarks>
    Public Function GetAttachByFileName(ByVal astrFN As String) As Attachment

        For Each objAttachment As Attachment In Me
            ' Only the argument is trimmed, not the stored FileName, so a stored name with
            ' surrounding spaces never matches. A Nothing argument throws
            ' NullReferenceException. The first match is returned.
            If objAttachment.FileName = astrFN.Trim() Then
                Return objAttachment
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks if the collection contains a particular 
    ''' attachment object.
    ''' </summary>
    ''' <param name="objAttach">The attachment object to be checked.</param>
    ''' <returns>True if contained, else false.</returns>
    Public Overloads Function Contains(ByVal objAttach As Attachment) As Boolean
        Dim objCurrAttach As Attachment

        objCurrAttach = objAttach

        If objCurrAttach Is Nothing Then
            Return False
        End If

        For Each objAttachment As Attachment In Me
            ' Matches by AttachID, not by reference, so another object with the same id counts
            ' as contained.
            If objAttachment.AttachID = objCurrAttach.AttachID Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Gets the attachment by filename and parent type.
    ''' </summary>
    ''' <param name="astrFN">Name of the attachment.</param>
    ''' <param name="parType">Type of the parent.</param>
    ''' <returns>Attachment object.</returns>
    Public Function GetAttachByFileNameAndType _
        (ByVal astrFN As String, ByVal parType As Attachment.ParentTypeEnum) _
            As Attachment

        For Each objAttachment As Attachment In Me
            ' And does not short-circuit, so both tests run for every element. The argument is
            ' trimmed, as in GetAttachByFileName.
            If objAttachment.FileName = astrFN.Trim() And _
                objAttachment.ParType = parType Then
                Return objAttachment
            End If
        Next

        Return Nothing
    End Function

End Class
