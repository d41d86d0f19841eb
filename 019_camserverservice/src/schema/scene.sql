-- The scene.db template that SceneEngine copies for each camera (data\<id>-n.db, data\<id>-p.db).
CREATE TABLE scene(time INTEGER PRIMARY KEY, data BLOB);
