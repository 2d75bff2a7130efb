-- GestorAnalytics 2.0: the tables that the program reads and writes. It can run again: a table
-- that exists is kept. tb_importacao_historico and tb_importacao_arquivos_brutos are created by
-- HistoricoImportacao and ArquivoBrutoImportacao on first use.

IF OBJECT_ID('dbo.tb_clientes','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_clientes(
        id INT IDENTITY(1,1) PRIMARY KEY,
        razao_social NVARCHAR(200) NOT NULL,
        nome_fantasia NVARCHAR(200) NULL,
        cnpj_cpf VARCHAR(20) NULL,
        telefone VARCHAR(20) NULL,
        email NVARCHAR(200) NULL,
        cidade NVARCHAR(100) NULL,
        uf CHAR(2) NULL,
        ativo BIT NOT NULL DEFAULT 1,
        data_cadastro DATETIME2 NOT NULL DEFAULT SYSDATETIME()
    );
END
GO

IF OBJECT_ID('dbo.tb_planilhas_importadas','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_planilhas_importadas(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        nome_arquivo NVARCHAR(500) NOT NULL,
        caminho_arquivo NVARCHAR(1000) NULL,
        hash_arquivo VARCHAR(64) NOT NULL,
        total_linhas INT NOT NULL DEFAULT 0,
        total_colunas INT NOT NULL DEFAULT 0,
        data_importacao DATETIME2 NOT NULL DEFAULT SYSDATETIME()
    );
    CREATE INDEX IX_planilhas_importadas_cliente ON dbo.tb_planilhas_importadas(cliente_id, hash_arquivo);
END
GO

IF OBJECT_ID('dbo.tb_planilha_linhas','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_planilha_linhas(
        id BIGINT IDENTITY(1,1) PRIMARY KEY,
        planilha_id INT NOT NULL REFERENCES dbo.tb_planilhas_importadas(id),
        numero_linha INT NOT NULL,
        hash_linha VARCHAR(64) NOT NULL
    );
    CREATE INDEX IX_planilha_linhas_planilha ON dbo.tb_planilha_linhas(planilha_id, numero_linha);
END
GO

IF OBJECT_ID('dbo.tb_planilha_campos','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_planilha_campos(
        id BIGINT IDENTITY(1,1) PRIMARY KEY,
        planilha_id INT NOT NULL REFERENCES dbo.tb_planilhas_importadas(id),
        numero_linha INT NOT NULL,
        nome_coluna NVARCHAR(255) NOT NULL,
        valor_coluna NVARCHAR(MAX) NULL
    );
    CREATE INDEX IX_planilha_campos_planilha ON dbo.tb_planilha_campos(planilha_id, numero_linha, nome_coluna);
END
GO

IF OBJECT_ID('dbo.tb_plano_contas','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_plano_contas(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        classificacao VARCHAR(50) NOT NULL,
        nome_conta NVARCHAR(200) NOT NULL,
        codigo_original VARCHAR(50) NULL,
        conta_pai_id INT NULL REFERENCES dbo.tb_plano_contas(id),
        ativa BIT NOT NULL DEFAULT 1,
        CONSTRAINT UQ_plano_contas_classificacao UNIQUE(cliente_id, classificacao)
    );
END
GO

IF OBJECT_ID('dbo.tb_lancamentos_classificados','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_lancamentos_classificados(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        planilha_id INT NOT NULL REFERENCES dbo.tb_planilhas_importadas(id),
        numero_linha INT NOT NULL,
        plano_conta_id INT NULL REFERENCES dbo.tb_plano_contas(id),
        status_classificacao VARCHAR(20) NOT NULL DEFAULT 'PENDENTE',
        origem_classificacao VARCHAR(20) NULL,
        data_classificacao DATETIME2 NULL,
        data_cadastro DATETIME2 NOT NULL DEFAULT SYSDATETIME()
    );
    CREATE INDEX IX_lancamentos_planilha ON dbo.tb_lancamentos_classificados(cliente_id, planilha_id, numero_linha);
END
GO

IF OBJECT_ID('dbo.tb_dre_grupos','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_dre_grupos(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        nome_grupo NVARCHAR(100) NOT NULL,
        ordem INT NOT NULL DEFAULT 0,
        soma_no_resultado BIT NOT NULL DEFAULT 0,
        ativo BIT NOT NULL DEFAULT 1
    );
END
GO

IF OBJECT_ID('dbo.tb_dre_configuracao_contas','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_dre_configuracao_contas(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        plano_conta_id INT NOT NULL REFERENCES dbo.tb_plano_contas(id),
        dre_grupo_id INT NOT NULL REFERENCES dbo.tb_dre_grupos(id),
        ordem INT NOT NULL DEFAULT 0,
        exibir_detalhe BIT NOT NULL DEFAULT 1,
        ativo BIT NOT NULL DEFAULT 1,
        CONSTRAINT UQ_dre_configuracao_conta UNIQUE(cliente_id, plano_conta_id)
    );
END
GO

IF OBJECT_ID('dbo.tb_planilha_colunas_config','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_planilha_colunas_config(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        planilha_id INT NOT NULL REFERENCES dbo.tb_planilhas_importadas(id),
        nome_coluna NVARCHAR(255) NOT NULL,
        nome_exibicao NVARCHAR(255) NULL,
        tipo_dado NVARCHAR(50) NULL,
        funcao_campo VARCHAR(30) NULL,
        visualizar BIT NOT NULL DEFAULT 1,
        usar_classificacao BIT NOT NULL DEFAULT 0,
        usar_filtro BIT NOT NULL DEFAULT 0,
        ordem_exibicao INT NOT NULL DEFAULT 0,
        ativa BIT NOT NULL DEFAULT 1
    );
END
GO

IF OBJECT_ID('dbo.tb_regras_classificacao','U') IS NULL
BEGIN
    CREATE TABLE dbo.tb_regras_classificacao(
        id INT IDENTITY(1,1) PRIMARY KEY,
        cliente_id INT NOT NULL REFERENCES dbo.tb_clientes(id),
        planilha_id INT NOT NULL REFERENCES dbo.tb_planilhas_importadas(id),
        nome_coluna NVARCHAR(255) NOT NULL,
        valor_coluna NVARCHAR(MAX) NULL,
        plano_conta_id INT NOT NULL REFERENCES dbo.tb_plano_contas(id)
    );
END
GO

-- Automatic classification of one import: each PENDENTE entry whose field in a rule's column
-- equals the rule's value takes the rule's account. Entries already classified are kept.
CREATE OR ALTER PROCEDURE dbo.sp_classificar_planilha
    @cliente_id INT,
    @planilha_id INT
AS
BEGIN
    SET NOCOUNT ON;

    UPDATE tb_lancamentos_classificados
    SET
        plano_conta_id = r.plano_conta_id,
        status_classificacao = 'CLASSIFICADO',
        origem_classificacao = 'AUTOMATICA',
        data_classificacao = GETDATE()
    FROM tb_regras_classificacao r
    INNER JOIN tb_planilha_campos c
        ON c.planilha_id = r.planilha_id
       AND c.nome_coluna = r.nome_coluna
       AND c.valor_coluna = r.valor_coluna
    WHERE r.cliente_id = @cliente_id
      AND r.planilha_id = @planilha_id
      AND tb_lancamentos_classificados.cliente_id = @cliente_id
      AND tb_lancamentos_classificados.planilha_id = @planilha_id
      AND tb_lancamentos_classificados.numero_linha = c.numero_linha
      AND tb_lancamentos_classificados.status_classificacao = 'PENDENTE';
END
GO
