-- The rows the example and the tests start from. Event 0 is the system event: EVENT_TYPE 1 says
-- RequestFlow is active, and its EVENT_RULE, where the activation key would be, is left empty.
INSERT INTO ID_EVENT VALUES (0, 0, 0, 0, 'RequestFlow System', 1, NULL, 0, 0, NULL, NULL, NULL, NULL);
INSERT INTO ID_EVENT VALUES (10, 1, 1, 1, 'New Request', 1, 'new.ico', 20, 0, NULL, 'NEW', NULL, NULL);
INSERT INTO ID_EVENT VALUES (20, 1, 1, 2, 'Sent to Supplier', 1, 'sent.ico', 30, 0, NULL, 'SENT', NULL, NULL);
INSERT INTO ID_EVENT VALUES (30, 1, 1, 3, 'Received', 1, 'received.ico', 0, 0, NULL, 'RECEIVED', NULL, NULL);

INSERT INTO ID_APPLICATION VALUES (0, 'System', NULL, 'IN', 'Y');
INSERT INTO ID_APPLICATION VALUES (1, 'ILL Borrowing', NULL, 'IN', 'N');

INSERT INTO ID_ACCESS_USER VALUES ('SYSTEM', 'SYSTEM');

INSERT INTO ID_REQUEST VALUES ('R-1001', 1, 20, 'BORROW', 'SENT', 'LOAN', NULL, '2026-12-01 09:30:00');
INSERT INTO ID_REQUEST VALUES ('R-1002', 1, 10, 'BORROW', 'NEW', 'COPY', NULL, NULL);
INSERT INTO ID_REQUEST VALUES ('R-1003', 1, 30, 'BORROW', 'RECEIVED', 'LOAN', 'LAT', '2026-11-20 14:00:00');
