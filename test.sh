#!/usr/bin/env bash
# Installs what a clean Debian machine lacks, builds the solution and runs the tests.
set -eu
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null \
    || ! command -v wkhtmltopdf >/dev/null || ! command -v qpdf >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx-light libsqlite3-0 wkhtmltopdf qpdf
fi
export MONO_IOMAP=all
dotnet build Enterprise.sln -nologo -v q
dotnet test Enterprise.sln --no-build -nologo
