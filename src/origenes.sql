CREATE TABLE origenes (
    clave       VARCHAR(100) NOT NULL,
    version_app INTEGER      NOT NULL
);
