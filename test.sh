#!/usr/bin/env bash
# The tests: starts the site with start.sh, asks it for Default.aspx with bill SC 85 of store 2 in
# the database and checks the bill file, then runs the test project.
set -euo pipefail
cd "$(dirname "$0")"
./start.sh
PGPASSWORD=fennoren psql -q -h localhost -U fennoren -d fennoren -v ON_ERROR_STOP=1 -f tests/PageBill.sql

bill='run/D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Wonder\1\SC85.txt'
rm -f "$bill"
test "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/Default.aspx)" = 200
grep -q '^ *TAX INVOICE COPY' "$bill"
grep -q '^Green Tea      2.00    75.00   8.33   137.50' "$bill"
echo "Default.aspx wrote SC85.txt"

dotnet test tests/Fennoren.Tests.vbproj
