''' <summary>
'''  The different states an object can contain
''' </summary>
Public Enum ObjectStateEnum

    '''<summary>
    ''' The current object differs from the last accepted state
    '''</summary>
    Modified

    '''<summary>
    ''' The object is "new"
    '''</summary>
    Added

    '''<summary>
    ''' The object is deleted
    '''</summary>
    Deleted

End Enum

''' <summary>
'''  An Interface members to implement an Unit of Work Pattern
''' </summary>
Public Interface IObjectState

    '''<summary>
    ''' The current object state
    '''</summary>
    ReadOnly Property ObjectState As ObjectStateEnum

    '''<summary>
    ''' Accepts the current object state into the last accepted state
    '''</summary>
    Sub AcceptChanges()

    '''<summary>
    ''' Reset the current object state to the last accepted state
    '''</summary>
    Sub RejectChanges()

End Interface
