''' <summary>
''' The operations that can be performed on an object.
''' </summary>
Public Enum Operation
    ''' <summary>
    ''' Values are implicit from 0, so inserting a member renumbers every member after it.
    ''' </summary>
    Add
    Edit
    Assign
    Complete
    Delete
    AddComment
End Enum

''' <summary>
''' These represent the different objects that are returned on the basis
''' of different criteria.
''' </summary>
Public Enum RelatedObjectEnum
    ''' <summary>
    ''' Starts at 1, so an unset value of 0 matches no member.
    ''' </summary>
    Project = 1
End Enum
