#!/bin/sh
# A scripted client session against the trading-server stand-in, started with
#   dotnet run --project stubs/TradingServer -- 8088
# Usage: sh stubs/TradingServer/session.sh [port]
B="http://127.0.0.1:${1:-8088}/trade"; J=$(mktemp)
get() { echo ">> $1"; curl -s -b "$J" -c "$J" "$B/$1"; echo; }
get "clnLogin.asp?U=demo&P=demo&AT=0&LT=0&VA=&LCID=2057&V=1"
get "GInstr.asp"
get "QCurr.asp?F=1"
get "NewOrder.asp?Pr=0&Pr1=0&Cnt=100&ICode=EUR/USD&Type=1&Valid=1&BS=1&ReqID=1&ish=0&MSO=0&hpi=0&CLV=1001&IID=1"
get "NewOrder.asp?Pr=1.0&Pr1=0&Cnt=50&ICode=EUR/USD&Type=2&Valid=2&BS=1&ReqID=2&ish=0&MSO=0&hpi=0&CLV=1001&IID=1"
get "QCurr.asp?F=0"
get "clnOrd.asp&TS="
get "clnPos.asp?TS="
get "ClnHpos.asp?TS="
ID=$(curl -s -b "$J" "$B/clnOrd.asp?II=1&ST=2&TS=" | sed -n 's/^\*ORDRS(end)\*\([0-9]*\)#.*/\1/p')
get "CancelOrder.asp?OID=$ID&ReqID=3"
get "clnAcc.asp?TS="
rm -f "$J"
