#!/usr/bin/env bash
# Builds every project, starts the local PostgreSQL that the tests use, and runs all tests
# under the LLM service stand-in (stubs/LLMService).
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v pg_ctlcluster >/dev/null; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
version=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main
pg_lsclusters -h | grep "^$version main" | grep -q online || pg_ctlcluster "$version" main start
su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\""
for project in stubs/LLMService example tests; do dotnet build "$project"; done
dotnet stubs/LLMService/bin/Debug/net10.0/LLMService.dll dotnet test tests --no-build
