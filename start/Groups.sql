-- The platform groups that the start's example needs, mapped to the directory stand-in's groups.
INSERT INTO Groups (GroupId, Name, BusinessUnitGuid, WindowsGroup) VALUES
    ('6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4e01', 'Staff', '6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4eb1', 1),
    ('6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4e02', 'Domain Users', '6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4eb2', 1);
