INSERT INTO `forms_u1` VALUES (1,'lufode',12345,'lufian',0,0,0,0,0,'ind.past.3sg',0,0,0,'v',0,0,0,0,0),(2,'hus',20001,'hus',0,0,0,0,0,'nom.sg',0,0,0,'n',0,0,0,0,0);
INSERT INTO `forms_u1` VALUES (3,'lufodon',12345,'lufian',0,0,0,0,0,'ind.past.pl',0,0,0,'v',0,0,0,0,0);
INSERT INTO `corpus` VALUES (7,'lufode','ind.past.3sg','v'),(8,'hus','nom.sg','n');
