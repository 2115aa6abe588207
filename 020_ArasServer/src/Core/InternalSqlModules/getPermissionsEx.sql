-- GetPermissions: 1 when an Access row of the permission grants the requested right to one of
-- the user's identities, else 0. The identity list is the user's identity ids joined by commas.
-- The Creator, Manager and Owner identities stand for the item's creator (the current user),
-- its managed_by_id and its owned_by_id; a team role stands for the team members holding it.
CREATE FUNCTION $full_function_name$ (
    @permission_type NVARCHAR(64),
    @permission_id   CHAR(32),
    @created_by_id   CHAR(32),
    @managed_by_id   CHAR(32),
    @owned_by_id     CHAR(32),
    @team_id         CHAR(32),
    @identity_list   NVARCHAR(MAX),
    @ip_address      NVARCHAR(64),
    @current_user_id CHAR(32),
    @creator_id      CHAR(32),
    @manager_id      CHAR(32),
    @owner_id        CHAR(32))
RETURNS INT
AS
BEGIN
    RETURN (
        SELECT ISNULL(MAX(CASE
                            WHEN CASE @permission_type
                                   WHEN 'can_get' THEN a.can_get
                                   WHEN 'can_discover' THEN a.can_discover
                                   WHEN 'can_update' THEN a.can_update
                                   WHEN 'can_delete' THEN a.can_delete
                                   WHEN 'can_change_access' THEN a.can_change_access
                                   WHEN 'show_permissions_warning' THEN a.show_permissions_warning
                                 END = 1 THEN 1
                            ELSE 0
                          END), 0)
        FROM   $ACCESS$ a
        WHERE  a.source_id = @permission_id
               AND ( CHARINDEX(a.related_id, @identity_list) > 0
                      OR ( a.related_id = @creator_id AND @created_by_id = @current_user_id )
                      OR ( a.related_id = @manager_id AND CHARINDEX(@managed_by_id, @identity_list) > 0 )
                      OR ( a.related_id = @owner_id AND CHARINDEX(@owned_by_id, @identity_list) > 0 )
                      OR EXISTS (SELECT 1
                                 FROM   $TEAM_IDENTITY$ t
                                 WHERE  t.source_id = @team_id
                                        AND t.team_role = a.related_id
                                        AND CHARINDEX(t.related_id, @identity_list) > 0) ));
END
