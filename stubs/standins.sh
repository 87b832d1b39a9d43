#!/usr/bin/env bash
# Starts the stand-in servers on 127.0.0.1 (AWS: moto_server; GitHub: stubs/GithubServer; Google
# Translate: stubs/TranslateServer), sets the settings that point the project at them, runs the
# command given, and stops the servers when it ends. Data folders: STANDIN_DIR (a new temporary one
# unless set) holds the GitHub stand-in's data, the Elastic Beanstalk file and the SQL Server folder.
set -euo pipefail
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
export STANDIN_DIR=${STANDIN_DIR:-$(mktemp -d)}
mkdir -p "$STANDIN_DIR/github" "$STANDIN_DIR/sqlserver"
free_port() { python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])'; }
wait_port() {
  for _ in $(seq 300); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.2; done
  echo "standins: nothing answers on port $1" >&2; return 1
}
pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT

aws_port=$(free_port)
moto_server -H 127.0.0.1 -p "$aws_port" > "$STANDIN_DIR/moto.log" 2>&1 & pids+=($!)
export AWS_ENDPOINT_URL=http://127.0.0.1:$aws_port
export AWS_ACCESS_KEY_ID=${AWS_ACCESS_KEY_ID:-test} AWS_SECRET_ACCESS_KEY=${AWS_SECRET_ACCESS_KEY:-test}
export AWS_REGION=${AWS_REGION:-us-east-1} AWS_DEFAULT_REGION=${AWS_DEFAULT_REGION:-us-east-1}
export ELASTICBEANSTALK_DATA_FILE=${ELASTICBEANSTALK_DATA_FILE:-$STANDIN_DIR/elasticbeanstalk.json}
export SQLSERVER_CONNECTION=${SQLSERVER_CONNECTION:-Server=$STANDIN_DIR/sqlserver}

dotnet build "$here/GithubServer/GithubServer.vbproj" -o "$STANDIN_DIR/githubserver" -v q -nologo > "$STANDIN_DIR/githubserver.log"
github_port=$(free_port)
export GITHUB_STANDIN_DATA=${GITHUB_STANDIN_DATA:-$STANDIN_DIR/github}
dotnet "$STANDIN_DIR/githubserver/GithubServer.dll" "$github_port" >> "$STANDIN_DIR/githubserver.log" 2>&1 & pids+=($!)
export GITHUB_API_URL=http://127.0.0.1:$github_port/ GITHUB_CLONE_URL=$GITHUB_STANDIN_DATA/
export GITHUB_TOKEN=${GITHUB_TOKEN:-standin-token}

translate_port=$(free_port)
python3 "$here/TranslateServer/translate_server.py" "$translate_port" > "$STANDIN_DIR/translate.log" 2>&1 & pids+=($!)
export GOOGLE_TRANSLATE_URL=http://127.0.0.1:$translate_port/

wait_port "$aws_port"; wait_port "$github_port"; wait_port "$translate_port"
"$@"
