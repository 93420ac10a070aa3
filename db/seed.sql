-- Dialing rules and area codes: numbering-plan facts in their plainest form. No users.

REPLACE INTO DialRules (CountryID, CountryName, CountryCode, NationalCode, NatCodeinDisplay, LocalDialing, LocalRuleBase, NationalRuleBase,
  MobileRuleBase, MobilePrefix, MobileNormTrans, TollFreeRuleBase, TollFreePrefix, PremiumRuleBase, PremiumPrefix, ServiceNormRule, InternationalCode) VALUES
('US', 'United States', '1', '1?', 0, 0, '', '[2-9]\\d\\d[2-9]\\d{6}',
  '', '', '', '8(00|33|44|55|66|77|88)[2-9]\\d{6}', '1', '(900|976)[2-9]\\d{6}', '1', '([2-9]11)', '011'),
('CA', 'Canada', '1', '1?', 0, 0, '', '[2-9]\\d\\d[2-9]\\d{6}',
  '', '', '', '8(00|33|44|55|66|77|88)[2-9]\\d{6}', '1', '(900|976)[2-9]\\d{6}', '1', '([2-9]11)', '011'),
('JM', 'Jamaica', '1', '1?', 0, 0, '', '[2-9]\\d\\d[2-9]\\d{6}',
  '', '', '', '8(00|33|44|55|66|77|88)[2-9]\\d{6}', '1', '(900|976)[2-9]\\d{6}', '1', '(11[09])', '011'),
('GB', 'United Kingdom', '44', '0', 0, 1, '[2-9]\\d{5,7}', '[1-9]\\d{8,9}',
  '(7[1-57-9]\\d{8})', '0', '$1', '80[08]\\d{6,7}', '0', '9[018]\\d{8}', '0', '(1\\d\\d|999|112)', '00'),
('DE', 'Germany', '49', '0', 0, 1, 'DialRules_DE', '[2-9]\\d{5,10}',
  '(1[5-7]\\d{8,9})', '0', '$1', '800\\d{7}', '0', '900\\d{7}', '0', '(11[02]|11[68]\\d{2,3})', '00'),
('IT', 'Italy', '39', '', 0, 0, '', '0\\d{5,10}',
  '(3\\d{8,9})', '', '$1', '80[03]\\d{6}', '', '89[2-9]\\d{3,6}', '', '(11[2-8])', '00');

REPLACE INTO AreaCodes (ID, CountryID, AreaCode, Region) VALUES
(1, 'GB', 20, 'London'),
(2, 'GB', 121, 'Birmingham'),
(3, 'GB', 131, 'Edinburgh'),
(4, 'GB', 161, 'Manchester'),
(5, 'DE', 30, 'Berlin'),
(6, 'DE', 40, 'Hamburg'),
(7, 'DE', 69, 'Frankfurt am Main'),
(8, 'DE', 89, 'Muenchen'),
(9, 'US', 201, 'NJ'),
(10, 'US', 202, 'DC'),
(11, 'US', 206, 'WA'),
(12, 'US', 212, 'NY'),
(13, 'US', 213, 'CA'),
(14, 'US', 312, 'IL'),
(15, 'US', 415, 'CA'),
(16, 'US', 425, 'WA'),
(17, 'CA', 403, 'AB'),
(18, 'CA', 416, 'ON'),
(19, 'CA', 514, 'QC'),
(20, 'CA', 604, 'BC'),
(21, 'CA', 613, 'ON'),
(22, 'JM', 658, 'JM'),
(23, 'JM', 876, 'JM'),
(24, 'IT', 6, 'Roma');

REPLACE INTO DialRules_DE (AreaCode, LocalRuleBase) VALUES
(30, '[1-9]\\d{4,7}'),
(40, '[1-9]\\d{4,7}'),
(69, '[1-9]\\d{4,7}'),
(89, '[1-9]\\d{4,7}');
