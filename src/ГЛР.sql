-- The tables that the checks read: codes as TEXT, areas as DOUBLE.
CREATE TABLE Словарь_СубъектовРФ (КодСубъектаРФ TEXT, НаименованиеСубъектаРФ TEXT);
CREATE TABLE Словарь_Лесничеств (КодСубъектаРФ TEXT, КодЛесничества TEXT, НаименованиеЛесничества TEXT);

CREATE TABLE Сп_СпособЛВ_12 (КодСЛ TEXT, КодСтроки TEXT);
CREATE TABLE Данные_12ГЛР (КодСубъектаРФ TEXT, КодЛесничества TEXT, КодСЛ TEXT,
    ЛЗВГари DOUBLE, ЛЗВПогибшие DOUBLE, ЛЗВВырубки DOUBLE, ЛЗВПрогалины DOUBLE, ЛЗВЛесовосстановлениеИтого DOUBLE,
    НЗБолота DOUBLE, НЗПески DOUBLE, НЗПрочие DOUBLE, НЗИтого DOUBLE);
CREATE TABLE Данные_12ГЛР_суб (КодСубъектаРФ TEXT, КодСЛ TEXT,
    ЛЗВГари DOUBLE, ЛЗВПогибшие DOUBLE, ЛЗВВырубки DOUBLE, ЛЗВПрогалины DOUBLE, ЛЗВЛесовосстановлениеИтого DOUBLE,
    НЗБолота DOUBLE, НЗПески DOUBLE, НЗПрочие DOUBLE, НЗИтого DOUBLE);

CREATE TABLE Сп_ЛесКультуры_13 (КодЛесКультуры TEXT, КодСтроки TEXT);
CREATE TABLE Данные_13ГЛР (КодСубъектаРФ TEXT, КодЛесничества TEXT, КодЛесКультуры TEXT,
    ЛесНасажденияВсегоПО DOUBLE, НесомкнувшиесяВсегоПО DOUBLE, ЛесНасажденияПГ DOUBLE, ПогиблоПГ DOUBLE, ВырубленоПГ DOUBLE,
    ЛесНасажденияПринято DOUBLE, НесомкнувшиесяПринято DOUBLE, ЛесНасажденияПередано DOUBLE, НесомкнувшиесяПередано DOUBLE,
    ПроведеноЛВМероприятий DOUBLE, ЛесНасаждения DOUBLE, НесомкнувшиесяВсего DOUBLE, НесомкнувшиесяНеуд DOUBLE, Списано DOUBLE);
CREATE TABLE Данные_13ГЛР_суб (КодСубъектаРФ TEXT, КодЛесКультуры TEXT,
    ЛесНасажденияВсегоПО DOUBLE, НесомкнувшиесяВсегоПО DOUBLE, ЛесНасажденияПГ DOUBLE, ПогиблоПГ DOUBLE, ВырубленоПГ DOUBLE,
    ЛесНасажденияПринято DOUBLE, НесомкнувшиесяПринято DOUBLE, ЛесНасажденияПередано DOUBLE, НесомкнувшиесяПередано DOUBLE,
    ПроведеноЛВМероприятий DOUBLE, ЛесНасаждения DOUBLE, НесомкнувшиесяВсего DOUBLE, НесомкнувшиесяНеуд DOUBLE, Списано DOUBLE);
