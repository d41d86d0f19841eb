-- The web client's texts (webclient.db): the <?ats gettext <class> <id> ?> tags of .ahtm pages, one column per language code (?lang=).
CREATE TABLE TEXTS(class TEXT, id INTEGER, en TEXT, cz TEXT, de TEXT, tr TEXT, sk TEXT, mn TEXT);
