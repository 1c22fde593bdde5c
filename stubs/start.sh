#!/bin/bash
# Starts the stand-ins of this folder, leaving alone a server already running: the main program light2012.exe
# (built and laid into site/), the vendor's control databases (MariaDB, seeded by controle.sql) and web site (nginx).
# Prints the http_proxy that sends the program's vendor URLs to the web site stand-in.
set -e
cd "$(dirname "$0")"
dados=/tmp/atualizador-mariadb
{
    dotnet build light2012 -o /tmp/atualizador-light2012
    cp /tmp/atualizador-light2012/light2012.exe site/versao/exec/
    if ! mysqladmin -s --socket=$dados.sock ping; then
        [ -d $dados ] || { mariadb-install-db --no-defaults --datadir=$dados --user=root >/dev/null; novo=1; }
        mariadbd --no-defaults --datadir=$dados --socket=$dados.sock --pid-file=$dados.pid --bind-address=127.0.0.1 --port=3306 --user=root </dev/null >$dados.log 2>&1 &
        until mysqladmin -s --socket=$dados.sock ping; do sleep 1; done
        [ -z "$novo" ] || mariadb --socket=$dados.sock <controle.sql
    fi
    [ -f /tmp/atualizador-nginx.pid ] && kill -0 "$(cat /tmp/atualizador-nginx.pid)" || nginx -p "$PWD" -c nginx.conf -e /tmp/atualizador-nginx.log
} >&2
echo http://127.0.0.1:8089
