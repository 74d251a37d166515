#!/usr/bin/env bash
# Makes a company of the payroll accounts program's stand-in (see company.sql) for a run or a test:
#   make-company.sh <company database file> [general data folder]
# It writes the database (replacing one that is there) and the payroll INI, \LANVIRIA PAYROLL.INI
# (/LANVIRIA PAYROLL.INI under MONO_IOMAP=all), whose [Controls] DataPath names the general data
# folder (by default Data beside the company's folder) as Windows writes it, with backslashes. The
# sample template goes into the general data folder's Templates.
set -euo pipefail
database="$1"
mkdir -p "$(dirname "$database")"
folder="$(cd "$(dirname "$database")" && pwd)"
datapath="${2:-$(dirname "$folder")/Data}"
mkdir -p "$datapath/Templates"
cp "$(dirname "$0")/Enrolment Letter.docx" "$datapath/Templates/"
rm -f "$database"
sqlite3 "$database" < "$(dirname "$0")/company.sql"
printf '[Controls]\r\nDataPath=%s\r\n' "${datapath//\//\\}" > "/LANVIRIA PAYROLL.INI"
echo "company: $database; general data folder: $datapath"
