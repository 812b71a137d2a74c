#!/usr/bin/env bash
# Builds and runs the tests against a private MariaDB server that it starts and stops.
set -u
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null || exit 1
fi
dir=$(mktemp -d)
mariadb-install-db --no-defaults --user="$(id -un)" --datadir="$dir/data" --skip-test-db >"$dir/install.log" 2>&1 || { cat "$dir/install.log"; exit 1; }
mariadbd --no-defaults --user="$(id -un)" --datadir="$dir/data" --socket="$dir/sock" --pid-file="$dir/pid" \
  --skip-networking --lower-case-table-names=1 --skip-grant-tables >"$dir/server.log" 2>&1 &
pid=$!
trap 'kill "$pid"; wait "$pid"; rm -rf "$dir"' EXIT
for _ in $(seq 60); do
  mariadb-admin --no-defaults --socket="$dir/sock" ping >/dev/null 2>&1 && break
  sleep 1
done
export PROFITLOSS_TEST_DB="Server=$dir/sock;Protocol=Unix;User ID=root"
dotnet test tests/ProfitLossReport.Tests
