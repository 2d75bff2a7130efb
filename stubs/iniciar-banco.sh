#!/usr/bin/env bash
# Part of the SQL Server stand-in: starts this machine's PostgreSQL (Debian's package), creates the
# database and the roles that the program's default settings name (My.Settings: NomeBanco,
# UsuarioBanco, SenhaBanco; for AutenticacaoWindows, the current user of this machine), and applies
# src/Banco/CriarBanco.sql through the stand-in client. It can run again. Run it as root.
# An argument names another database to prepare the same way (the tests use their own).
set -euo pipefail
cd "$(dirname "$0")/.."

BANCO=${1:-GestorAnalytics20}
USUARIO=usuario_exemplo
SENHA=SENHA_PLACEHOLDER
USUARIO_SO=$(id -un)

versao=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$versao main" || pg_createcluster "$versao" main >/dev/null
# A socket lock file that a server left when it was stopped unclean names a PID that may now be
# another process's, and would stop every start; one that is still shutting down is waited for.
pg_lsclusters -h | grep -q "^$versao main .* online" || rm -f /var/run/postgresql/.s.PGSQL.*.lock
for _ in $(seq 30); do
  su postgres -c "pg_isready -q" && break
  pg_ctlcluster "$versao" main start >/dev/null 2>&1 || sleep 1
done
su postgres -c "pg_isready -q" || { echo "PostgreSQL não iniciou" >&2; exit 1; }

psql_pg() { su postgres -c "PGOPTIONS=--client-min-messages=warning psql -v ON_ERROR_STOP=1 -qAt $*"; }
# With Encrypt, SQL Server's client checks the server's certificate and name: the server gets a
# certificate for localhost from an authority of its own, which this machine trusts (update-ca-certificates
# hands it on to Mono's store too).
conf=/etc/postgresql/$versao/main
if [ ! -f "$conf/servidor.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Autoridade local do GestorAnalytics" \
    -keyout "$conf/autoridade.key" -out "$conf/autoridade.crt" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout "$conf/servidor.key" -out "$conf/servidor.csr" 2>/dev/null
  openssl x509 -req -in "$conf/servidor.csr" -CA "$conf/autoridade.crt" -CAkey "$conf/autoridade.key" -CAcreateserial \
    -days 3650 -extfile <(echo "subjectAltName=DNS:localhost") -out "$conf/servidor.crt" 2>/dev/null
  chown postgres:postgres "$conf"/servidor.*
  chmod 600 "$conf/servidor.key"
fi
confiada=/usr/local/share/ca-certificates/gestoranalytics-local.crt
if ! cmp -s "$conf/autoridade.crt" "$confiada"; then
  install -m 644 "$conf/autoridade.crt" "$confiada"
  update-ca-certificates >/dev/null
fi
psql_pg "-c \"ALTER SYSTEM SET ssl_cert_file = '$conf/servidor.crt'\" -c \"ALTER SYSTEM SET ssl_key_file = '$conf/servidor.key'\" -c 'SELECT pg_reload_conf()'" >/dev/null
psql_pg "-c \"DO \\\$\\\$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$USUARIO') THEN CREATE ROLE $USUARIO LOGIN PASSWORD '$SENHA'; END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$USUARIO_SO') THEN CREATE ROLE \\\"$USUARIO_SO\\\" LOGIN; END IF;
END \\\$\\\$;\""
psql_pg "-c \"GRANT $USUARIO TO \\\"$USUARIO_SO\\\"\"" 2>/dev/null || true
if [ -z "$(psql_pg "-c \"SELECT 1 FROM pg_database WHERE datname = '$BANCO'\"")" ]; then
  psql_pg "-c 'CREATE DATABASE \"$BANCO\" OWNER $USUARIO'"
fi
# T-SQL's + between strings, the dbo schema first on the path, as SQL Server resolves names, and
# citext, the type the stand-in gives text so that it compares as SQL Server's usual collation does.
psql_pg "-d $BANCO -c \"CREATE SCHEMA IF NOT EXISTS dbo AUTHORIZATION $USUARIO;
  CREATE EXTENSION IF NOT EXISTS citext WITH SCHEMA public;
  ALTER DATABASE \\\"$BANCO\\\" SET search_path = dbo, public;
  DO \\\$\\\$ BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace WHERE n.nspname = 'dbo' AND o.oprname = '+') THEN
      CREATE OPERATOR dbo.+ (leftarg = text, rightarg = text, function = textcat);
    END IF;
  END \\\$\\\$;\""

dotnet build stubs/ExecutarScript/ExecutarScript.vbproj -nologo -v q -o stubs/ExecutarScript/bin/saida
mono stubs/ExecutarScript/bin/saida/ExecutarScript.exe src/Banco/CriarBanco.sql \
  "Data Source=localhost\\SQLEXPRESS;Initial Catalog=$BANCO;User ID=$USUARIO;Password=$SENHA"
# Text columns of tables made before the stand-in used citext become citext, their data kept.
psql_pg "-d $BANCO" <<'SQL'
DO $$ DECLARE c record; BEGIN
  FOR c IN SELECT table_name, column_name FROM information_schema.columns
           WHERE table_schema = 'dbo' AND data_type IN ('character varying', 'character', 'text') LOOP
    EXECUTE format('ALTER TABLE dbo.%I ALTER COLUMN %I TYPE citext', c.table_name, c.column_name);
  END LOOP;
END $$;
SQL

# Another system's database for frmImportarOdbc, with a table of 3 rows by 4 columns, read through
# ODBC: Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=origem_odbc_teste;Uid=usuario_exemplo;Pwd=SENHA_PLACEHOLDER
ORIGEM=origem_odbc_teste
if [ -z "$(psql_pg "-c \"SELECT 1 FROM pg_database WHERE datname = '$ORIGEM'\"")" ]; then
  psql_pg "-c 'CREATE DATABASE $ORIGEM OWNER $USUARIO'"
  psql_pg "-d $ORIGEM" <<SQL
SET ROLE $USUARIO;
CREATE TABLE lancamentos (data date, historico varchar(60), conta varchar(20), valor numeric(12,2));
INSERT INTO lancamentos VALUES ('2024-01-05', 'Venda de mercadorias', '3.1.01', 1500.00),
  ('2024-01-10', 'Aluguel', '4.2.03', -800.00), ('2024-01-15', 'Energia elétrica', '4.2.05', -215.37);
SQL
fi
