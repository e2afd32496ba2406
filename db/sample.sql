-- Sample data for the start; db/extern_scheme_definitions.xml names the same customers and schemes.
INSERT INTO customers VALUES
  ('5f0c1a2b3c4d4e5f8a9b0c1d2e3f4a5b', 'Alpine Telecom'),
  ('9e8d7c6b5a4948378f6e5d4c3b2a1908', 'Harbour Networks');

INSERT INTO ninja_keys_request_license_history
  (CustomerGUID, SchemeGUID, RequestType, InvoiceNumber, CustomerNumber, Quantity, LicenseKey, CreatedDate) VALUES
  ('5f0c1a2b3c4d4e5f8a9b0c1d2e3f4a5b', '973d69c961174d7796d2042fb6ada20c', 1, 'INV-2026-0101', 'C-1001', 25, 'KEY-A1', '2026-07-08 09:12:00'),
  ('5f0c1a2b3c4d4e5f8a9b0c1d2e3f4a5b', '973d69c961174d7796d2042fb6ada20c', 3, 'INV-2026-0177', 'C-1001', 10, 'KEY-A1', '2026-09-21 15:40:00'),
  ('5f0c1a2b3c4d4e5f8a9b0c1d2e3f4a5b', '973d69c961174d7796d2042fb6ada20c', 2, 'INV-2026-0230', 'C-1001', 35, 'KEY-A2', '2026-11-03 11:05:00'),
  ('5f0c1a2b3c4d4e5f8a9b0c1d2e3f4a5b', '1b2c3d4e5f60718293a4b5c6d7e8f901', 1, 'INV-2026-0190', 'C-1001', 5, 'KEY-B1', '2026-10-02 08:30:00'),
  ('9e8d7c6b5a4948378f6e5d4c3b2a1908', '2a3b4c5d6e7f80918273645546372819', 1, 'INV-2026-0054', 'C-2040', 50, 'KEY-C1', '2026-05-14 10:00:00'),
  ('9e8d7c6b5a4948378f6e5d4c3b2a1908', '2a3b4c5d6e7f80918273645546372819', 2, 'INV-2026-0211', 'C-2040', 20, 'KEY-C2', '2026-10-27 16:20:00');
