DROP TABLE IF EXISTS person;
CREATE TABLE person (
    id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    name VARCHAR(50) NULL,
    age INT NULL,
    born DATE NULL
);
INSERT INTO person (name, age, born) VALUES
    ('Ann', 30, '1990-01-01'),
    ('Bob', 40, '1980-05-06'),
    ('Joanna', 50, '1970-01-01'),
    (NULL, 60, NULL);

DROP PROCEDURE IF EXISTS person_older_than;
CREATE PROCEDURE person_older_than(IN min_age INT)
    SELECT id, name, age, born FROM person WHERE age > min_age ORDER BY id;
