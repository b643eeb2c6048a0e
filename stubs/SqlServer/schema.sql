-- Stand-in for the Market database (SQL Server can't be had here): the schema the program and the
-- stored procedures (Procedures*.cs) use, in SQLite declared with SQL Server type names, so that
-- result columns go out with those types. No demo data: tests bring their own rows. The analytic
-- catalogue below is reference data the filter procedures need.
--
-- MarketSqlString queries (agreed with "app"):
--   AgentQuery           SELECT [Код торгового агента], [Фио агента], Фамилия, Имя, Отчество, Цвет FROM [Торговые агенты] ORDER BY [Фио агента]
--   AgentColorUpdate     UPDATE [Торговые агенты] SET [Цвет] = {1} WHERE [Код торгового агента] = {0}
--   SelectAgentByUser    SELECT [Код торгового агента], [Код пользователя], [Фио агента] AS ФИО, Фамилия, Имя, Отчество
--                        FROM [Торговые агенты] WHERE [Код пользователя] IS NOT NULL ORDER BY [Фио агента]
--   TransportQuery       SELECT [Код транспорта], [Код партнера], [Наименование марки автомобиля], [Номер транспорта], Прицеп,
--                        [Номер прицепа], [Наименование модели автомобиля], [Наименование модификации автомобиля],
--                        [Цвет автомобиля], VIN, Вес, Объем, [Код водителя], [Цветовой код], AT FROM Транспорт ORDER BY [Номер транспорта]
--   TransportUpdateAT    UPDATE Транспорт SET AT = {1} WHERE [Код транспорта] = {0}
--   TransportUpdateColor UPDATE Транспорт SET [Цветовой код] = {1} WHERE [Код транспорта] = {0}
-- TableAdapters: RPC with named parameters, see Procedures.Documents.cs (@spid; Список_маршрутных_листов
-- @Код_транспорта int, @Начальная_дата datetime, @Конечная_дата datetime; Список_накладных @Код_маршрутного_листа int).
-- Filter dialog catalogue (tree roots/analytics of a form): SELECT a.[Вид аналитики], a.Аналитика, a.[Вид поля], a.[Код аналитики]
--   FROM Аналитики a JOIN [Аналитики в формах] f ON f.[Код аналитики] = a.[Код аналитики] WHERE f.[Наименование формы] = @form

CREATE TABLE Конфигурация ([Подключения] smallint NOT NULL, [Подключения_Профи] smallint NOT NULL);
INSERT INTO Конфигурация VALUES (0, 0);

CREATE TABLE Пользователи ([Код пользователя] integer PRIMARY KEY, [Имя пользователя] nvarchar(128) NOT NULL,
	[Код вида лицензии пользователя] int NOT NULL DEFAULT 0);
CREATE TABLE [Виды прав доступа] ([Код вида прав доступа] int PRIMARY KEY, [Наименование вида прав доступа] nvarchar(100) NOT NULL);
CREATE TABLE [Служебные таблицы] ([Код таблицы] int PRIMARY KEY, [Название таблицы] nvarchar(128) NOT NULL,
	[Назначение прав доступа] int NOT NULL DEFAULT 0);
CREATE TABLE [Права доступа] ([Код записи] integer PRIMARY KEY, [Имя пользователя] nvarchar(128) NOT NULL,
	[Код вида прав доступа] int NOT NULL, [Код права доступа] int NOT NULL,
	Просмотр bit NOT NULL DEFAULT 0, Добавление bit NOT NULL DEFAULT 0, Изменение bit NOT NULL DEFAULT 0, Удаление bit NOT NULL DEFAULT 0);

CREATE TABLE Склады ([Код склада] int PRIMARY KEY, [Наименование склада] nvarchar(255) NOT NULL, Адрес nvarchar(255),
	longitude decimal(18,6), latitude decimal(18,6));
CREATE TABLE Партнеры ([Код партнера] int PRIMARY KEY, [Наименование партнера] nvarchar(255) NOT NULL, Адрес nvarchar(255),
	[Адрес офиса] nvarchar(255), [Пункт разгрузки] nvarchar(255), [Район города] nvarchar(100),
	[Внешний склад] bit NOT NULL DEFAULT 0, [Транспорт партнера] int, longitude decimal(18,6), latitude decimal(18,6));
CREATE TABLE [Торговые агенты] ([Код торгового агента] int PRIMARY KEY, [Фио агента] nvarchar(150) NOT NULL,
	Фамилия nvarchar(50), Имя nvarchar(50), Отчество nvarchar(50), Цвет int, [Код пользователя] int);
-- agent <-> partner by contract (by order: Документы.[Код торгового агента])
CREATE TABLE Договоры ([Код договора] integer PRIMARY KEY, [Код партнера] int NOT NULL, [Код торгового агента] int NOT NULL,
	[Номер договора] nvarchar(50));
CREATE TABLE Транспорт ([Код транспорта] int PRIMARY KEY, [Код партнера] int NOT NULL DEFAULT 0,
	[Наименование марки автомобиля] nvarchar(100), [Номер транспорта] nvarchar(50), Прицеп nvarchar(50), [Номер прицепа] nvarchar(50),
	[Наименование модели автомобиля] nvarchar(100), [Наименование модификации автомобиля] nvarchar(100), [Цвет автомобиля] nvarchar(50),
	VIN nvarchar(50), Вес float NOT NULL DEFAULT 0, Объем float NOT NULL DEFAULT 0, [Код водителя] int NOT NULL DEFAULT 0,
	[Цветовой код] int, AT bit NOT NULL DEFAULT 0);

-- Operation types; a named restriction (Список_документов @Ограничение_для_типов_операций) with no rows restricts nothing.
CREATE TABLE [Типы операций] ([Код типа операции] int PRIMARY KEY, [Название типа операции] nvarchar(100) NOT NULL);
CREATE TABLE [Ограничения для типов операций] (Ограничение nvarchar(100) NOT NULL, [Код типа операции] int NOT NULL);

-- Documents; for 'Перемещение' the receiving warehouse is [Код склада получателя]. A route sheet
-- ('Маршрутный лист') is linked to itself; its documents carry its code in [Код связи с маршрутным листом].
CREATE TABLE Документы ([Код документа] integer PRIMARY KEY, [Номер документа] nvarchar(50), Дата datetime NOT NULL,
	[Дата создания] datetime, [Код типа операции] int NOT NULL, [Код партнера] int, [Код склада получателя] int,
	[Главный склад] int NOT NULL DEFAULT 0, [Код торгового агента] int, [Пункт разгрузки] nvarchar(255),
	Вес float NOT NULL DEFAULT 0, Объем float NOT NULL DEFAULT 0, [Кол-во упаковок] int NOT NULL DEFAULT 0,
	Очередность int NOT NULL DEFAULT 0, [Код транспорта] int, [Код водителя] int, [Код связи с маршрутным листом] int,
	Удален bit NOT NULL DEFAULT 0, Проект bit NOT NULL DEFAULT 0, Отгружен bit NOT NULL DEFAULT 0,
	Оплачен bit NOT NULL DEFAULT 0, Отложен bit NOT NULL DEFAULT 0);
-- The document work list per spid (Список_документов)
CREATE TABLE [Список документов] (spid int NOT NULL, [Код документа] int NOT NULL, Порядок int NOT NULL);

-- GPS points; [Код торгового агента] or [Код транспорта] is 0 when the point is not of that kind
CREATE TABLE [Координаты коммуникаторов] ([Код коммуникатора] int NOT NULL DEFAULT 0, [Время записи] datetime NOT NULL,
	Latitude decimal(18,6) NOT NULL, Longitude decimal(18,6) NOT NULL, Смещение float NOT NULL DEFAULT 0,
	[Код торгового агента] int NOT NULL DEFAULT 0, [Код транспорта] int NOT NULL DEFAULT 0);

-- CRM visit tasks and their weekly schedules
CREATE TABLE CRM_Расписания ([Код расписания] integer PRIMARY KEY,
	Пн bit NOT NULL DEFAULT 0, Вт bit NOT NULL DEFAULT 0, Ср bit NOT NULL DEFAULT 0, Чт bit NOT NULL DEFAULT 0,
	Пт bit NOT NULL DEFAULT 0, Сб bit NOT NULL DEFAULT 0, Вс bit NOT NULL DEFAULT 0,
	Пн_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000', Вт_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000',
	Ср_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000', Чт_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000',
	Пт_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000', Сб_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000',
	Вс_Время datetime NOT NULL DEFAULT '1900-01-01 00:00:00.000', Одинаковое_время bit NOT NULL DEFAULT 0);
CREATE TABLE CRM_Задания ([Код задания] integer PRIMARY KEY, [Код пользователя] int NOT NULL, [Код партнера] int NOT NULL,
	[Наименование задания] nvarchar(255), [Дата и время начала] datetime NOT NULL, [Код расписания] int NOT NULL);

-- Filters: the analytic catalogue, the analytics each form offers, the condition rows per spid,
-- and saved filters with their rows. [Поле] is the column an analytic restricts in a list.
CREATE TABLE Аналитики ([Код аналитики] int PRIMARY KEY, Аналитика nvarchar(100) NOT NULL, [Вид аналитики] nvarchar(100) NOT NULL,
	[Вид поля] nvarchar(20) NOT NULL, Поле nvarchar(100), Источник nvarchar(400));
CREATE TABLE [Аналитики в формах] ([Наименование формы] nvarchar(100) NOT NULL, [Код аналитики] int NOT NULL);
CREATE TABLE Фильтр ([Код записи] integer PRIMARY KEY, spid int NOT NULL, [Код аналитики] int NOT NULL, Код int NOT NULL DEFAULT 0,
	Наименование nvarchar(255), Знак nvarchar(2) NOT NULL DEFAULT '=', Значение1 nvarchar(255), Значение2 nvarchar(255),
	[Код стадии выполнения заказа] int NOT NULL DEFAULT 0, Ограничения bit NOT NULL DEFAULT 0);
CREATE TABLE Фильтр_в_формах ([Код фильтра в форме] integer PRIMARY KEY AUTOINCREMENT, [Наименование формы] nvarchar(100) NOT NULL,
	[Наименование фильтра] nvarchar(100) NOT NULL, [Имя пользователя] nvarchar(128) NOT NULL,
	[По умолчанию] bit NOT NULL DEFAULT 0, Общедоступный bit NOT NULL DEFAULT 0);
CREATE TABLE Фильтр_в_формах_строки ([Код фильтра в форме] int NOT NULL, [Код аналитики] int NOT NULL, Код int NOT NULL DEFAULT 0,
	Наименование nvarchar(255), Знак nvarchar(2) NOT NULL DEFAULT '=', Значение1 nvarchar(255), Значение2 nvarchar(255),
	[Код стадии выполнения заказа] int NOT NULL DEFAULT 0, Ограничения bit NOT NULL DEFAULT 0);

-- Row sets the list procedures filter (columns = the analytics' [Поле])
CREATE VIEW Документы_для_фильтра AS SELECT d.*, d.[Главный склад] AS [Код склада], p.[Наименование партнера], p.[Район города]
	FROM Документы d LEFT JOIN Партнеры p ON p.[Код партнера] = d.[Код партнера];
CREATE VIEW Договоры_для_фильтра AS SELECT k.[Код торгового агента], p.*
	FROM Договоры k JOIN Партнеры p ON p.[Код партнера] = k.[Код партнера];

INSERT INTO Аналитики VALUES
	(1, 'По партнерам', 'Партнеры', 'Список', 'Код партнера', 'SELECT [Код партнера] AS Код, [Наименование партнера] AS Наименование FROM Партнеры ORDER BY 2'),
	(2, 'По наименованию партнера', 'Партнеры', 'Текст', 'Наименование партнера', 'SELECT DISTINCT [Наименование партнера] AS Наименование FROM Партнеры ORDER BY 1'),
	(3, 'По коду-счетчику партнера', 'Партнеры', 'Число', 'Код партнера', NULL),
	(4, 'По районам города', 'Партнеры', 'Текст', 'Район города', 'SELECT DISTINCT [Район города] AS Наименование FROM Партнеры WHERE [Район города] IS NOT NULL ORDER BY 1'),
	(5, 'По торговым агентам', 'Агенты', 'Список', 'Код торгового агента', 'SELECT [Код торгового агента] AS Код, [Фио агента] AS Наименование FROM [Торговые агенты] ORDER BY 2'),
	(6, 'По типам операций', 'Документы', 'Список', 'Код типа операции', 'SELECT [Код типа операции] AS Код, [Название типа операции] AS Наименование FROM [Типы операций] ORDER BY 2'),
	(7, 'По складам', 'Документы', 'Список', 'Код склада', 'SELECT [Код склада] AS Код, [Наименование склада] AS Наименование FROM Склады ORDER BY 2'),
	(8, 'По дате документа', 'Документы', 'Дата', 'Дата', NULL),
	(9, 'По времени создания исходного документа', 'Документы', 'Дата', 'Дата создания', NULL),
	(10, 'По коду-счетчику документа', 'Документы', 'Число', 'Код документа', NULL),
	(11, 'Удален', 'Документы', 'Бит', 'Удален', NULL),
	(12, 'Проект', 'Документы', 'Бит', 'Проект', NULL),
	(13, 'Отгружен', 'Документы', 'Бит', 'Отгружен', NULL),
	(14, 'Оплачен', 'Документы', 'Бит', 'Оплачен', NULL),
	(15, 'Отложен', 'Документы', 'Бит', 'Отложен', NULL);
INSERT INTO [Аналитики в формах] SELECT 'MapMarket.Список партнеров', [Код аналитики] FROM Аналитики WHERE [Код аналитики] <= 4;
INSERT INTO [Аналитики в формах] SELECT 'MapMarket.Список складов', 7;
INSERT INTO [Аналитики в формах] SELECT 'MapMarket.Список накладных', [Код аналитики] FROM Аналитики;
INSERT INTO [Аналитики в формах] SELECT 'MapMarket.Список агентов', [Код аналитики] FROM Аналитики;

-- Configurable reports: the catalogue's fields ([Очередность по умолчанию] NULL = not in the default set)
CREATE TABLE [Настраиваемые отчеты] ([Код отчета] integer PRIMARY KEY, Справочник nvarchar(50) NOT NULL,
	[Наименование отчета] nvarchar(100), Общедоступный bit NOT NULL DEFAULT 0, [По умолчанию] bit NOT NULL DEFAULT 0,
	Шрифт nvarchar(100), [Имя пользователя] nvarchar(128));
CREATE TABLE [Поля справочников] ([Код поля] int PRIMARY KEY, Справочник nvarchar(50) NOT NULL, Наименование nvarchar(100) NOT NULL,
	[Очередность по умолчанию] int);
CREATE TABLE [Поля_в_настраиваемых_отчетах] ([Код отчета] int NOT NULL, [Код поля] int NOT NULL, Очередность int NOT NULL DEFAULT 999);
