-- The tables and columns NFETaltatix reads and writes, each taken from the statements that use it.
create table empresa (
    nromaquina int,
    estado varchar(2),
    nomecertificado varchar(500),
    cgc varchar(20)
)
GO
create table notafiscal (
    idnota int,
    nomearquivo varchar(100),
    datan datetime,
    serie int,
    operacao varchar(60),
    xml1 varchar(max),
    informacoes varchar(250),
    chave varchar(44),
    cancelado varchar(1),
    situacao varchar(1),
    protocolo varchar(20),
    recibo varchar(20),
    numnfe int,
    xmsg varchar(250),
    XMLCancelamento varchar(max),
    cancelamentoenviado varchar(1),
    codigobarraadicional varchar(50),
    pdf_fsda varchar(1)
)
GO
create table numnfe (
    numnfe int,
    serie int
)
GO
create table notafiscalinutilizacao (
    idnota int,
    nomearquivo varchar(100),
    final int,
    protocolo varchar(20),
    informacoes varchar(250)
)
GO
create table NOTAFISCALCARTACORRECAO (
    idcarta int,
    sequencia int,
    nomearquivo varchar(100),
    chavedeacesso varchar(44),
    situacao varchar(100),
    protocolo varchar(20),
    emailenviado varchar(1)
)
GO
create table downloadnfe (
    iddownloadnfe int identity(1,1) primary key,
    chave varchar(44),
    situacao varchar(1),
    nomefornecedor varchar(100),
    nsu int,
    dataemissao datetime,
    valornfe decimal(18,2),
    cnpj varchar(14),
    numeroCompra int,
    arquivo varchar(200),
    motivo varchar(500),
    xmlnfe varchar(max),
    protEventConfirmacao varchar(20),
    operacao int
)
GO
create table SeqEventoNFE (
    idseqevento int identity(1,1) primary key,
    chave varchar(44),
    operacao varchar(50)
)
GO
create table compra (
    numero int,
    idnotafiscal int,
    mtdata datetime,
    mtforn int,
    mtfisc varchar(20),
    modelo varchar(2),
    serie int,
    chavenfe varchar(44),
    cancelado varchar(1),
    datacancelado datetime
)
GO
create table entrada (
    idcompra int,
    codprod int,
    quant decimal(18,3),
    cancelado varchar(1)
)
GO
create table estoquedia (
    idestoquedia int identity(1,1) primary key,
    datainventario datetime,
    produto int,
    descricao varchar(100),
    tipo varchar(10),
    codloja int,
    inicio decimal(18,3) default 0,
    producao decimal(18,3) default 0,
    compra decimal(18,3) default 0,
    venda decimal(18,3) default 0,
    saida decimal(18,3) default 0,
    perda decimal(18,3) default 0,
    devolucao decimal(18,3) default 0,
    retirada decimal(18,3) default 0,
    transferencia decimal(18,3) default 0,
    ajuste decimal(18,3) default 0,
    final decimal(18,3) default 0
)
GO
create table produto (
    codigo int,
    nome varchar(100),
    tipo varchar(10),
    estoque decimal(18,3),
    codloja int
)
GO
create table saida (
    nfe int,
    baixa varchar(1)
)
GO
create table clientes (
    codigo int,
    nome varchar(100)
)
GO
create table vendas (
    codigo int,
    senha varchar(50)
)
GO
create table logoperacional (
    data datetime,
    operador int,
    form varchar(50),
    entidade varchar(100),
    descricao varchar(250)
)
GO
