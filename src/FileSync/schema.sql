CREATE TABLE users_tree (
    user_tree_id INT NOT NULL PRIMARY KEY,
    relation_path NVARCHAR(400) NULL,
    folder_has_folder_child_desktop_id INT NULL,
    through_users_tree_folder_name NVARCHAR(400) NULL,
    through_users_tree_folder_id INT NULL,
    through_users_tree_is_logged VARCHAR(20) NULL,
    linked_to_current_id INT NULL,
    deleted BIT NOT NULL DEFAULT 0
);
