-- GetDiscoverPermissions: one row with column p. For can_get and can_discover, p is $can_get$
-- when the user may get the item; otherwise p is 1 when the requested right (can_discover,
-- show_permissions_warning, ...) is granted, else 0. Identities match as in GetPermissions.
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
RETURNS TABLE
AS
RETURN
    SELECT ISNULL(MAX(CASE
                        WHEN @permission_type IN ('can_get', 'can_discover') AND a.can_get = 1 THEN $can_get$
                        WHEN CASE @permission_type
                               WHEN 'can_get' THEN a.can_get
                               WHEN 'can_discover' THEN a.can_discover
                               WHEN 'can_update' THEN a.can_update
                               WHEN 'can_delete' THEN a.can_delete
                               WHEN 'can_change_access' THEN a.can_change_access
                               WHEN 'show_permissions_warning' THEN a.show_permissions_warning
                             END = 1 THEN 1
                        ELSE 0
                      END), 0) AS p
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
                                    AND CHARINDEX(t.related_id, @identity_list) > 0) );
