-- The tables that the master page reads and writes. The keys make a repeated insert fail.
Create Table fixaOpcoesMenus (OpcaoMenu Integer Primary Key, Descricao Text, DescricaoCurta Text, DescricaoCurtaPortugues Text, DescricaoCurtaIngles Text,
    Form Text, Icon Text, BarraMenu Integer, SubBarraMenu Integer, Aplicacao Text, Modulo Text, LinhasPagina Integer);
Create Table sisBarrasMenusSub (BarraMenu Integer, SubBarraMenu Integer, Descricao Text, CorFrom Integer, CorTo Integer, IconSize Integer,
    Primary Key (BarraMenu, SubBarraMenu));
Create Table sisBarrasMenusSubOpcoes (BarraMenu Integer, SubBarraMenu Integer, OpcaoMenu Integer, NumOrdem Integer, sisOpcoesOpcao Integer, Ocultar Integer,
    Primary Key (BarraMenu, SubBarraMenu, OpcaoMenu));
Create Table sisOpcoesPermissoes (Opcao Integer Primary Key, OpcaoPai Integer, BarraMenu Integer, OpcaoMenu Integer, Ordem Text, Descricao Text,
    Executar Integer, Ler Integer, Alterar Integer, Inserir Integer, Apagar Integer, Pessoal Integer);
Create Table sisGruposPermissoes (IdGrupo Text, Opcao Integer, Executar Integer, Ler Integer, Primary Key (IdGrupo, Opcao));
Create Table sisUtilizadoresGrupos (IdUtilizador Text, IdGrupo Text, Primary Key (IdUtilizador, IdGrupo));
Create Table OpcoesFiltrosLinhas (Filtro Integer, Contador Integer, Opcao Integer, Primary Key (Filtro, Contador));
Create Table OpcoesFiltrosLinhasValores (Filtro Integer, Contador Integer, NumeroEmpregado Integer, Form Text, Primary Key (Filtro, Contador, NumeroEmpregado));
Create Table sisUtilizadores (IdUtilizador Text Primary Key, Nome Text, NumeroEmpregado Integer);
Create Table sisTraducoes (Portugues Text Primary Key, Ingles Text);

Insert Into sisBarrasMenusSub (BarraMenu, SubBarraMenu, Descricao, CorFrom, CorTo, IconSize) Values (18, 1, 'CronosWeb', 0, 0, 0);
