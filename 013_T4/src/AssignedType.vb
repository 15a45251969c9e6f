''' <summary>
''' Implicit values: Explicit 0, AdminRiskAll 1, CrossFirm 2; inserting renumbers later members.
''' </summary>
Public Enum AssignedType
 Explicit     'assigned group to user in user table (e.g. trader to master)
 AdminRiskAll 'group authority is implied by admin risk access to all groups, not explicitly assigned in the database
 CrossFirm    'assigned from an account of one firm to an account of another firm
End Enum
