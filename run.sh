#!/usr/bin/env bash
# Builds the three services and serves them on http://127.0.0.1:8080 under Mono:
# fastcgi-mono-server4 behind nginx, with the stand-in search service from stubs/.
#   ./run.sh        serves until Ctrl+C
#   ./run.sh test   serves, runs the tests, then stops what it started
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
for project in 001_DiscoveryService/src/DiscoveryService.csproj 002_ResearchPane/src/ResearchPane.vbproj \
               stubs/GoogleSearch/GoogleSearch.vbproj; do
    dotnet build -nologo -v q "$project"
done
data=002_ResearchPane/src/App_Data
rm -f $data/ResearchPane.db
sqlite3 $data/ResearchPane.db < $data/ResearchPane.sql

mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:8080;
        # The search client's calls arrive here through its proxy setting (003's web.config).
        location = /search/beta2 {
            rewrite ^ /GoogleSearch/GoogleSearch.asmx last;
        }
        location / {
            fastcgi_pass 127.0.0.1:8081;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
apps=/DiscoveryService:$root/001_DiscoveryService/src,/ResearchPane:$root/002_ResearchPane/src
apps+=,/GoogleResearchLibraryVBNet:$root/003_GoogleResearchLibraryVBNet/src,/GoogleSearch:$root/stubs/GoogleSearch
fastcgi-mono-server4 /socket=tcp:127.0.0.1:8081 /applications=$apps > "$run/mono.log" 2>&1 &
mono_pid=$!
nginx -c "$run/nginx.conf" -p "$run" &
nginx_pid=$!
trap 'kill $nginx_pid $mono_pid 2>/dev/null' EXIT
for _ in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:8080/ResearchPane/QueryProcessor.asmx?wsdl" && break
    sleep 1
done

if [ "${1:-}" = test ]; then
    status=0
    for tests in 001_DiscoveryService/tests 002_ResearchPane/tests 003_GoogleResearchLibraryVBNet/tests; do
        dotnet test "$tests" || status=1
    done
    exit $status
fi
echo "Serving on http://127.0.0.1:8080/ (Ctrl+C stops)"
wait
