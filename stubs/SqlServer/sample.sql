-- Sample data for the SQL Server stand-in: a small organisation as its desktop client fills it.
-- Users: Иванов sees the whole organisation (viv = 0); Петров sees what names him or his unit
-- in pop1 to pop5 (viv = 1, ispolyes = 0); Сидоров also what names him in the lists and the
-- person columns (viv = 1, ispolyes = 1); Козлов sees the whole organisation but has no
-- internal register. All four belong to the unit Канцелярия.

INSERT INTO login9 ([key], text, parent, viv, usv, ispolyes, nono) VALUES
 (N'10', N'Канцелярия', N'0_', 0, 0, 0, 0),
 (N'11', N'Иванов', N'10', 0, 1, 0, 1),
 (N'12', N'Петров', N'10', 1, 2, 0, 1),
 (N'13', N'Сидоров', N'10', 1, 3, 1, 1),
 (N'14', N'Козлов', N'10', 0, 4, 0, 2);

INSERT INTO login10 (usv, text, kl) VALUES
 (1, N'Входящая корреспонденция', 1), (1, N'Исходящая корреспонденция', 1), (1, N'Внутренние документы', 1),
 (2, N'Входящая корреспонденция', 1), (2, N'Исходящая корреспонденция', 1), (2, N'Внутренние документы', 1),
 (3, N'Входящая корреспонденция', 1), (3, N'Исходящая корреспонденция', 1), (3, N'Внутренние документы', 1),
 (4, N'Входящая корреспонденция', 1), (4, N'Исходящая корреспонденция', 1), (4, N'Внутренние документы', 0);

INSERT INTO usebases (nono, naim, vib, nn) VALUES
 (1, N'ООО Ромашка', 1, 1),
 (2, N'АО Василёк', 1, 2);

INSERT INTO rekv (nn, naim, pre1, pre2, pre3, pos1, pos2, pos3) VALUES
 (1, N'ООО Ромашка', N'', N'', N'', N'', N'', N''),
 (2, N'АО Василёк', N'В-', N'', N'', N'', N'', N'');

INSERT INTO vx (nom, org, nmestonah, datt0, nosit, tip, otpr, Nish, Datish0, Pol, tema, dkk0, ktr, period, Dsnk0, Mestonah, foto2, pop1, pop2, otvall) VALUES
 (1, 1, N'9', N'12.01.2026', N'Бумага', N'Письмо', N'Министерство', N'01-15', N'10.01.2026', N'', N'О графике отпусков', N'30.01.2026', 1, 0, N'', N'Архив', N'stubs/files/vx-other.txt', N'Петров', N'', NULL),
 (2, 1, N'10', N'14.01.2026', N'Бумага', N'Запрос', N'Налоговая', N'77', N'13.01.2026', N'', N'Запрос сведений', N'20.01.2026', 0, 0, N'19.01.2026', N'', N'', N'', N'Канцелярия', NULL),
 (3, 1, N'11', N'20.01.2026', N'Эл. почта', N'Письмо', N'Поставщик', N'5', N'19.01.2026', N'', N'Счёт на оплату', N'27.01.2026', 0, 1, N'', N'', N'', N'', N'', N'Смирнов, Сидоров'),
 (4, 1, N'12', N'22.01.2026', N'Бумага', N'Приказ', N'Учредитель', N'3', N'21.01.2026', N'Сидоров', N'Об аудите', N'05.02.2026', 1, 0, N'02.02.2026', N'', N'', N'', N'', NULL),
 (5, 1, N'13', N'25.01.2026', N'Бумага', N'Письмо', N'Банк', N'88', N'24.01.2026', N'', N'Выписка банка', N'', 0, 0, N'', N'', N'', N'', N'', N'Смирнов'),
 (6, 1, N'14', N'26.01.2026', N'Бумага', N'Письмо', N'Фонд', N'9', N'25.01.2026', N'', N'Сверка взносов', N'', 0, 0, N'', N'', N'', N'', N'', N' Смирнов, Сидоров '),
 (7, 2, N'1', N'15.01.2026', N'Бумага', N'Письмо', N'Арендатор', N'4', N'14.01.2026', N'', N'Продление аренды', N'01.02.2026', 1, 0, N'', N'', N'', N'', N'', NULL);

INSERT INTO [is] (nomis, org, nmestonah, blank, datt0, vxnom, dvxo0, nosit, tip, pol, nvxpol, dpol0, otprav, ispol, namdok, tema, dsk0, kon, period, datisp0, foto2, doppol1, pop1, pop3) VALUES
 (1, 1, N'1', N'Б-7', N'13.01.2026', N'10', N'14.01.2026', N'Бумага', N'Ответ', N'Налоговая', N'', N'', N'Иванов', N'Сидоров', N'Сведения', N'Ответ на запрос сведений', N'20.01.2026', 1, 0, N'', N'stubs/files/is-other.txt', N'Инспекция', N'Петров', N''),
 (2, 1, N'2', N'', N'16.01.2026', N'', N'', N'Эл. почта', N'Письмо', N'Поставщик', N'', N'', N'Иванов', N'Иванов', N'', N'Заявка на поставку', N'', 0, 0, N'18.01.2026', N'', N'', N'', N'Канцелярия'),
 (3, 1, N'3', N'', N'21.01.2026', N'', N'', N'Бумага', N'Письмо', N'Банк', N'', N'', N'Сидоров', N'Иванов', N'', N'Запрос выписки', N'', 0, 0, N'', N'', N'', N'', N''),
 (4, 1, N'4', N'', N'23.01.2026', N'', N'', N'Бумага', N'Письмо', N'Фонд', N'', N'', N'Иванов', N'Иванов', N'', N'Сверка взносов', N'', 1, 0, N'24.01.2026', N'', N'', N'', N''),
 (5, 2, N'1', N'', N'16.01.2026', N'', N'', N'Бумага', N'Письмо', N'Арендатор', N'', N'', N'Иванов', N'Иванов', N'', N'Условия аренды', N'', 0, 0, N'', N'', N'', N'', N'');

INSERT INTO vnu (nomis, org, nmestonah, datt0, vxnom, tip, pol, otprav, ispol, dapo0, nosit, tema, dsk0, kon, period, datisp0, foto2, poluch, pop1, pop2, otvall) VALUES
 (1, 1, N'1', N'11.01.2026', N'', N'Служебная записка', N'Бухгалтерия', N'Иванов', N'Иванов', N'', N'Бумага', N'О премировании', N'31.01.2026', 1, 0, N'', N'stubs/files/vnu-other.txt', N'Иванов', N'Петров', N'', NULL),
 (2, 1, N'2', N'15.01.2026', N'', N'Приказ', N'Все отделы', N'Иванов', N'Иванов', N'', N'Бумага', N'О режиме работы', N'', 0, 0, N'16.01.2026', N'', N'Иванов', N'', N'Канцелярия', NULL),
 (3, 1, N'3', N'19.01.2026', N'', N'Служебная записка', N'Склад', N'Иванов', N'Иванов', N'', N'Бумага', N'Об инвентаризации', N'', 0, 0, N'', N'', N'Сидоров', N'', N'', NULL),
 (4, 1, N'4', N'24.01.2026', N'', N'Распоряжение', N'Отдел кадров', N'Иванов', N'Иванов', N'', N'Бумага', N'О дежурствах', N'', 1, 0, N'27.01.2026', N'', N'Иванов', N'', N'', N' Смирнов, Сидоров '),
 (5, 1, N'5', N'26.01.2026', N'', N'Служебная записка', N'Охрана', N'Иванов', N'Иванов', N'', N'Бумага', N'О пропусках', N'', 0, 0, N'', N'', N'Иванов', N'', N'', NULL),
 (6, 2, N'1', N'17.01.2026', N'', N'Приказ', N'Все отделы', N'Козлов', N'Козлов', N'', N'Бумага', N'Об открытии филиала', N'', 0, 0, N'', N'', N'Козлов', N'', N'', NULL);

INSERT INTO fotvx (dopn, nnreg, put) VALUES (1, 1, N'stubs/files/vx-scan.txt'), (2, 5, N'stubs/files/vx-scan.txt');
INSERT INTO vxpril (nono, nomm, pdf) VALUES (1, 1, N'stubs/files/vx-annex.txt');
INSERT INTO avxof (dopn, nnreg, foto1) VALUES (1, 1, N'stubs/files/vx-reply.txt');
INSERT INTO fotis (dopn, nnreg, put) VALUES (1, 1, N'stubs/files/is-scan.txt');
INSERT INTO aisof (dopn, nnreg, foto1) VALUES (1, 1, N'stubs/files/is-reply.txt');
INSERT INTO fotvnu (dopn, nnreg, put) VALUES (1, 1, N'stubs/files/vnu-scan.txt');
INSERT INTO vnpril (nono, nomm, pdf) VALUES (1, 1, N'stubs/files/vnu-annex.txt');
INSERT INTO avnof (dopn, nnreg, foto1) VALUES (1, 1, N'stubs/files/vnu-reply.txt');
